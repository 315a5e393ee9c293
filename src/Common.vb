' * 共通の関数：文字列の分割・検索、データの場所、ファイルの起動
Module Common

    Private Declare Function ShellExecute Lib "shell32" Alias "ShellExecuteA" (ByVal hWnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As IntPtr

    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNORMAL As Integer = 1

    ''' <summary>
    ''' The 1-based position of the leftmost occurrence, at or after Start, of any of the
    ''' comma-separated strings in List; 0 when there is none. Index receives the 0-based place in
    ''' List of the string found there. Compare is handed to InStr, 0 being binary.
    ''' </summary>
    Public Function InString(ByVal Start As Integer, ByVal Txt As String, ByVal List As String, _
            ByVal Compare As Integer, ByRef Index As Integer) As Integer
        Dim Words() As String = Split(List, ",")
        InString = 0
        For ii As Integer = 0 To UBound(Words)
            Dim P As Integer = InStr(Start, Txt, Words(ii), Compare)
            If P <> 0 And (InString = 0 Or P < InString) Then
                InString = P
                Index = ii
            End If
        Next
    End Function

    ''' <summary>
    ''' Splits Txt, from position Start, at each of the single characters of Delimiters; the text
    ''' before Start begins the first token.
    ''' FlgDlm: every delimiter is a token of its own. FlgNul: no empty tokens.
    ''' Lump_A to Lump_B marks a span that stays inside one token, marks included; lump marks that
    ''' are delimiters split as delimiters. Flg2 and Flg4 are False at every call and do nothing.
    ''' </summary>
    Public Function Get_Token(ByVal Txt As String, ByVal Delimiters As String, _
            ByVal FlgDlm As Boolean, ByVal Flg2 As Boolean, ByVal FlgNul As Boolean, ByVal Flg4 As Boolean, _
            ByVal Lump_A As String, ByVal Lump_B As String, ByVal Start As Integer) As String()
        Dim Result() As String = {}
        Dim Token As String = Left(Txt, Start - 1)
        Dim FlgLump As Boolean = False
        Dim C As String
        For ii As Integer = Start To Len(Txt)
            C = Mid(Txt, ii, 1)
            If FlgLump Then
                Token &= C
                If C = Lump_B Then FlgLump = False
            ElseIf InStr(1, Delimiters, C) <> 0 Then
                If Not (FlgNul And Token = "") Then CommonArr.AddStr(Result, Token)
                If FlgDlm Then CommonArr.AddStr(Result, C)
                Token = ""
            Else
                Token &= C
                If C = Lump_A Then FlgLump = True
            End If
        Next
        If Not (FlgNul And Token = "") Then CommonArr.AddStr(Result, Token)
        Return Result
    End Function

    ''' <summary>
    ''' The Index-th field (from 0) of Txt split at Delimiter; "" past the end.
    ''' </summary>
    Public Function GeToken(ByVal Txt As String, ByVal Delimiter As String, ByVal Index As Integer) As String
        Dim Fields() As String = Split(Txt, Delimiter)
        If UBound(Fields) < Index Then Return ""
        Return Fields(Index)
    End Function

    ''' <summary>
    ''' True when the program runs as released, with no debugger attached.
    ''' </summary>
    Public Function IsPrm() As Boolean
        Return Not System.Diagnostics.Debugger.IsAttached
    End Function

    ''' <summary>
    ''' How many times Indent repeats at the start of Txt.
    ''' </summary>
    Public Function Get_Indent(ByVal Txt As String, ByVal Indent As String) As Integer
        Get_Indent = 0
        While Mid(Txt, Get_Indent * Len(Indent) + 1, Len(Indent)) = Indent
            Get_Indent += 1
        End While
    End Function

    ''' <summary>
    ''' The folder where the program keeps its data: the program's own folder.
    ''' </summary>
    Public ReadOnly Property DataPath() As String
        Get
            Return My.Application.Info.DirectoryPath
        End Get
    End Property

    '--- 関連付けられたアプリケーションでファイルを開く
    Public Sub LaunchApplication_by_File(ByVal Owner As Form, ByVal FileName As String, _
            ByVal Parameters As String, ByVal Folder As String, ByVal Show As Boolean)
        ShellExecute(Owner.Handle, "open", FileName, Parameters, Folder, IIf(Show, SW_SHOWNORMAL, SW_HIDE))
    End Sub

    ''' <summary>
    ''' A's items followed by B's; Nothing or an empty array counts as empty.
    ''' </summary>
    Public Function Merge_List_String(ByVal A() As String, ByVal B() As String) As String()
        Dim Result As New List(Of String)
        If Not IsNothing(A) Then Result.AddRange(A)
        If Not IsNothing(B) Then Result.AddRange(B)
        Return Result.ToArray()
    End Function

End Module
