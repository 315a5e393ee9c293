''' <summary>
''' Wraps file work for the program: shell copy, move, delete and rename through SHFileOperation,
''' special-folder lookup, opening files by VB file number with a shared error message, line, token,
''' CSV and byte readers, log files, folder creation and file listing. Module state ties the calls
''' together: m_Owner supplies the window handle that each of the four shell operations needs, and
''' m_FileName is the current file that the path properties and open functions fall back to when
''' given no name. Path properties that take a FileName store it in m_FileName, so reading one
''' changes what later no-argument calls see. The readers all go through File_OpenRead and treat -1
''' as failure, after ErrorHandler_FileOpen has already shown its message. MakeFolderAuto reads a
''' tab-indented outline and builds folders and placeholder files from it with File_Delete,
''' MakeFolder and File_OpenWrite.
''' </summary>
Module CommonFile

	''' <summary>
	''' When True, MakeFolder shows a message box for every folder it creates, including parent
	''' folders created by its recursion.
	''' </summary>
	Public TellMakeFolder As Boolean

#Region "API"

'--- コモンダイアログの構造体
Private Structure BROWSEINFO
    Dim hWndOwner As Integer
    Dim pIDLRoot As Integer
    Dim pszDisplayName As Integer
    Dim lpszTitle As Integer
    Dim ulFlags As Integer
    Dim lpfnCallback As Integer
    Dim lParam As Integer
    Dim iImage As Integer
End Structure

'--- ファイル操作構造体
Public Structure SHFILEOPSTRUCT
    Dim hWnd As IntPtr
    Dim wfunc As Integer
    Dim pfrom As IntPtr
    Dim pto As IntPtr
    Dim fFlags As Integer
    ''' <summary>
    ''' BOOL in the shell structure is four bytes, so the Boolean is marshalled as
    ''' UnmanagedType.Bool to keep the later fields at the right offsets.
    ''' </summary>
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)> _
    Dim fAnyOperationAborted As Boolean
    Dim hNamemappings As IntPtr
    Dim lpszProgressTitle As IntPtr
End Structure


''' <summary>
''' Bit flags for SHFILEOPSTRUCT.fFlags; callers combine them with Or, as the File_Delete default
''' does.
''' </summary>
Public Enum ENUM_FILE_OPERATION

	FOF_MULTIDESTFILES = &H1
	FOF_SILENT = &H4
	FOF_RENAMEONCOLLISION = &H8
	FOF_NOCONFIRMATION = &H10
	FOF_ALLOWUNDO = &H40
	FOF_FILESONLY = &H80
	FOF_SIMPLEPROGRESS = &H100
	FOF_NOCONFIRMMKDIR = &H200
	FOF_NOERRORUI = &H400

End Enum

Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer

Private Declare Function SHGetSpecialFolderLocation Lib "shell32" (ByVal hWndOwner As Integer, ByVal nFolder As Integer, ByRef ppidl As IntPtr) As Integer
Private Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidl As IntPtr, ByVal pszPath As String) As Integer
Private Declare Sub SHAddToRecentDocs Lib "shell32" (ByVal uFlag As Integer, ByVal pv As Integer)
''' <summary>
''' The ANSI entry point matches the strings built with StringToCoTaskMemAnsi in the File_
''' operations.
''' </summary>
Private Declare Function SHFileOperation Lib "shell32" Alias "SHFileOperationA" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

Private Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BROWSEINFO) As Integer
Private Declare Function lstrcat Lib "kernel32" Alias "lstrcatA" (ByVal lpString1 As String, ByVal lpString2 As String) As Integer

Private Const SHARD_PIDL As Integer = &H1
Private Const SHARD_PATH As Integer = &H2
Private Const FO_MOVE As Integer = &H1
Private Const FO_COPY As Integer = &H2
Private Const FO_DELETE As Integer = &H3
Private Const FO_RENAME As Integer = &H4

Private Const BIF_RETURNONLYFSDIRS As Short = 1                       'ファイルシステムのディレクトリだけを返す
Private Const BIF_DONTGOBELOWDOMAIN As Short = 2                      'ネットワーク上のフォルダを含まない
Private Const MAX_PATH As Short = 260

#End Region

Public Enum ENUM_FILE_TYPE
	FILE_TYPE_BINARY
	FILE_TYPE_TEXT
End Enum

Public Enum ENUM_SPECIAL_FOLDER
	CSIDL_DESKTOP = &H0
	CSIDL_INTERNET = &H1
	CSIDL_PROGRAMS = &H2
	CSIDL_CONTROLS = &H3
	CSIDL_PRINTERS = &H4
	CSIDL_PERSONAL = &H5
	CSIDL_FAVORITES = &H6
	CSIDL_STARTUP = &H7
	CSIDL_RECENT = &H8
	CSIDL_SENDTO = &H9
	CSIDL_BITBUCKET = &HA
	CSIDL_STARTMENU = &HB
	CSIDL_MYMUSIC = &HD
	CSIDL_DESKTOPDIRECTORY = &H10
	CSIDL_DRIVES = &H11
	CSIDL_NETWORK = &H12
	CSIDL_NETHOOD = &H13
	CSIDL_FONTS = &H14
	CSIDL_TEMPLATES = &H15
	CSIDL_COMMON_STARTMENU = &H16
	CSIDL_COMMON_PROGRAMS = &H17
	CSIDL_COMMON_STARTUP = &H18
	CSIDL_COMMON_DESKTOPDIRECTORY = &H19
	CSIDL_APPDATA = &H1A
	CSIDL_PRINTHOOD = &H1B
	CSIDL_LOCAL_APPDATA = &H1C
	CSIDL_ALTSTARTUP = &H1D
	CSIDL_COMMON_ALTSTARTUP = &H1E
	CSIDL_COMMON_FAVORITES = &H1F
	CSIDL_INTERNET_CACHE = &H20
	CSIDL_COOKIES = &H21
	CSIDL_HISTORY = &H22
	CSIDL_COMMON_APPDATA = &H23
	CSIDL_WINDOWS = &H24  'GetWindowsDirectory()
	CSIDL_SYSTEM = &H25   'GetSystemDirectory()
	CSIDL_PROGRAM_FILES = &H26
	CSIDL_MYPICTURES = &H27
	CSIDL_PROFILE = &H28
	CSIDL_PROGRAM_FILES_COMMON = &H2B
	CSIDL_COMMON_TEMPLATES = &H2D
	CSIDL_COMMON_DOCUMENTS = &H2E
	CSIDL_COMMON_ADMINTOOLS = &H2F
	CSIDL_ADMINTOOLS = &H30
	CSIDL_TEMP = &HFD
End Enum

'--- フォルダ選択ダイアログを開く
Public Function OpenDialogFolder(ByVal Obj As System.Windows.Forms.Form) As String

	' The root is the Desktop and the dialog opens at C:\Windows; Cancel or closing the dialog
	' gives "" rather than Nothing.
	Dim wFSD As New System.Windows.Forms.FolderBrowserDialog

	'最上位のフォルダ
	wFSD.RootFolder = Environment.SpecialFolder.Desktop
	'デフォルトの表示位置
	wFSD.SelectedPath = "C:\Windows"
	wFSD.ShowNewFolderButton = True

	'ダイアログ表示
	If (wFSD.ShowDialog(Obj) = System.Windows.Forms.DialogResult.OK) Then

		Return wFSD.SelectedPath

	Else

		Return ""

	End If

End Function

'--- ファイル操作
Private m_Owner As Form
''' <summary>
''' Current file name shared by Full, the path properties and the open functions; MakeFolder swaps
''' it temporarily and restores it.
''' </summary>
Private m_FileName As String

Public Property Owner() As Form
	Get
		Owner = m_Owner
	End Get
	Set(ByVal Value As Form)
		m_Owner = Value
	End Set
End Property

Public Sub File_Copy(ByRef file_a As String, ByRef file_b As String, Optional ByRef Flags As ENUM_FILE_OPERATION = 0)

	Dim op As SHFILEOPSTRUCT

	Dim ret As Integer

	' Owner must be set before any shell operation runs. Reading Handle through a Nothing
	' form throws NullReferenceException.
	op.hWnd = m_Owner.Handle
	op.wfunc = FO_COPY
	' The shell reads pFrom and pTo as lists ending in two nulls; the appended vbNullChar plus the
	' terminator StringToCoTaskMemAnsi adds give that double null for a single path.
	op.pfrom = System.Runtime.InteropServices.Marshal.StringToCoTaskMemAnsi(file_a & vbNullChar)
	op.pto = System.Runtime.InteropServices.Marshal.StringToCoTaskMemAnsi(file_b & vbNullChar)
	op.fFlags = Flags

	ret = SHFileOperation(op)
	' The unmanaged copies are freed only after SHFileOperation has returned, since the shell
	' reads them during the call.
	System.Runtime.InteropServices.Marshal.FreeCoTaskMem(op.pfrom)
	System.Runtime.InteropServices.Marshal.FreeCoTaskMem(op.pto)

End Sub

Public Sub File_Move(ByRef file_a As String, ByRef file_b As String, Optional ByRef Flags As ENUM_FILE_OPERATION = 0)

	Dim op As SHFILEOPSTRUCT

	Dim ret As Integer

	op.hWnd = m_Owner.Handle
	op.wfunc = FO_MOVE
	op.pfrom = System.Runtime.InteropServices.Marshal.StringToCoTaskMemAnsi(file_a & vbNullChar)
	op.pto = System.Runtime.InteropServices.Marshal.StringToCoTaskMemAnsi(file_b & vbNullChar)
	op.fFlags = Flags

	ret = SHFileOperation(op)
	System.Runtime.InteropServices.Marshal.FreeCoTaskMem(op.pfrom)
	System.Runtime.InteropServices.Marshal.FreeCoTaskMem(op.pto)

End Sub

''' <summary>
''' By default the delete shows no error dialog, asks for no confirmation and sends items to the
''' Recycle Bin through FOF_ALLOWUNDO.
''' </summary>
Public Sub File_Delete(ByRef file_a As String, Optional ByRef Flags As ENUM_FILE_OPERATION = ENUM_FILE_OPERATION.FOF_NOERRORUI Or ENUM_FILE_OPERATION.FOF_ALLOWUNDO Or ENUM_FILE_OPERATION.FOF_NOCONFIRMATION)

	Dim op As SHFILEOPSTRUCT
	Dim ret As Integer

	op.hWnd = m_Owner.Handle
	op.wfunc = FO_DELETE
	' Delete has no destination, so pto keeps the structure's default IntPtr.Zero.
	op.pfrom = System.Runtime.InteropServices.Marshal.StringToCoTaskMemAnsi(file_a & vbNullChar)
	op.fFlags = Flags

	ret = SHFileOperation(op)
	System.Runtime.InteropServices.Marshal.FreeCoTaskMem(op.pfrom)

End Sub

Public Sub File_Rename(ByRef file_a As String, ByRef file_b As String, Optional ByRef Flags As ENUM_FILE_OPERATION = 0)

	Dim op As SHFILEOPSTRUCT
	Dim ret As Integer

	op.hWnd = m_Owner.Handle
	op.wfunc = FO_RENAME
	op.pfrom = System.Runtime.InteropServices.Marshal.StringToCoTaskMemAnsi(file_a & vbNullChar)
	op.pto = System.Runtime.InteropServices.Marshal.StringToCoTaskMemAnsi(file_b & vbNullChar)
	op.fFlags = Flags

	ret = SHFileOperation(op)
	System.Runtime.InteropServices.Marshal.FreeCoTaskMem(op.pfrom)
	System.Runtime.InteropServices.Marshal.FreeCoTaskMem(op.pto)

End Sub

Public Function SystemFolder(ByVal Num As ENUM_SPECIAL_FOLDER) As String

    '各システムフォルダを取得

    Dim result As Integer 'APIの戻り値（成否）
    ' A 256-character null-filled buffer gives the ANSI APIs room to write; the text before the
    ' first Chr(0) is the path.
    Dim buffer As String = New String(Chr(0), 256) '戻り文字列

    Dim ret_S As String = ""

    Select Case Num
        Case ENUM_SPECIAL_FOLDER.CSIDL_WINDOWS
            'Windowsフォルダを取得
            result = GetWindowsDirectory(buffer, Len(buffer))
            ' For example a buffer holding C:\Windows followed by nulls finds Chr(0) at 11, so
            ' Left$ keeps 10 characters.
            ret_S = Left$(buffer, InStr(buffer, Chr(0)) - 1)
        Case ENUM_SPECIAL_FOLDER.CSIDL_SYSTEM
            'Systemフォルダを取得
            result = GetSystemDirectory(buffer, Len(buffer))
            ret_S = Left$(buffer, InStr(buffer, Chr(0)) - 1)
        Case ENUM_SPECIAL_FOLDER.CSIDL_TEMP
            'Tempフォルダを取得
            result = GetTempPath(Len(buffer), buffer)
            ret_S = Left$(buffer, InStr(buffer, Chr(0)) - 1)
        Case Else
            'フォルダを取得
            result = GetSpecialFolderPath(0, Num, ret_S)
    End Select

    Return ret_S

End Function

'--- 特殊なフォルダの取得
Private Function GetSpecialFolderPath(ByVal hWnd As Integer, ByVal Index As Integer, ByRef Buffer As String) As Integer

	Dim r As Integer, pidl As IntPtr
	Const buffer_SIZE As Short = 256
	Dim wBuffer As String = New String(Chr(0), buffer_SIZE)
	'いったんアイテムＩＤリストのアドレスを得る。
	r = SHGetSpecialFolderLocation(hWnd, Index, pidl)
	If r = 0 Then
		'続けて文字列に変換
		r = SHGetPathFromIDList(pidl, wBuffer)
		' The ID list is freed whether or not the conversion succeeded; for folders with no
		' file-system path the conversion fails and 1 is returned.
		System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pidl)
		If r Then
			'終端を探し、　文字数を数えて、Left$()で必要な文字数だけ返す
			Buffer = Left$(wBuffer, InStr(wBuffer, Chr(0)) - 1)
			GetSpecialFolderPath = 0    '値を獲得
		Else
			GetSpecialFolderPath = 1    'パスを数値にすることに失敗
		End If
	Else
		GetSpecialFolderPath = 2    '特殊なフォルダ名を取得できなかった
	End If
End Function

Private Function ErrorHandler_FileOpen(ByRef FileName As String) As Short

	' Reads the Err object set by the caller's On Error handler, so it must be called from inside
	' that handler before Err is cleared.
	If Err.Number <> 0 Then

		Select Case Err.Number

			Case 55 'ファイルが開かれている

				' Each branch offers OK to continue and Cancel to reach a Stop statement.
				If MsgBox(FileName & " は、既に開かれています。", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical) = MsgBoxResult.Cancel Then Stop

			Case 76 'パスが見つからない

				If MsgBox(FileName & " のパスが見つからないです。「書き込み時」", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical) = MsgBoxResult.Cancel Then Stop
			Case Else

				If MsgBox("#System Error for Write " & FileName & "!", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical) = MsgBoxResult.Cancel Then Stop
		End Select

	End If

	' Every path returns -1, the value callers of the open functions compare against.
	Return -1

End Function

Public Property Full() As String
	Get
		Full = m_FileName
	End Get
	Set(ByVal Value As String)
		m_FileName = Value
	End Set
End Property

Public ReadOnly Property Path(Optional ByVal FileName As String = "") As String
	Get
		If FileName <> "" Then
			m_FileName = FileName
		End If
		Dim wInt As Integer
		' Searching the reversed string finds the last backslash: for C:\a\b.txt (length 10) it is
		' at 6, so Left keeps 4 characters, C:\a.
		wInt = InStr(1, StrReverse(m_FileName), "\", CompareMethod.Text)
		If wInt = 0 Then
			Path = ""
		Else
			Path = Left(m_FileName, Len(m_FileName) - wInt)
		End If
	End Get
End Property

Public ReadOnly Property PathApp() As String
	Get
		Dim wInt As Integer
		wInt = InStr(1, StrReverse(m_FileName), "\", CompareMethod.Text)
		If wInt = 0 Then
			' A name with no backslash gives the application's own folder instead of "".
			PathApp = My.Application.Info.DirectoryPath
		Else
			PathApp = Left(m_FileName, Len(m_FileName) - wInt)
		End If
	End Get
End Property

Public ReadOnly Property Name(Optional ByVal FileName As String = "") As String
	Get
		If FileName <> "" Then
			m_FileName = FileName
		End If
		Dim wInt As Integer
		wInt = InStr(1, StrReverse(m_FileName), "\", CompareMethod.Text)
		If wInt = 0 Then
			Name = m_FileName
		Else
			' With the same example wInt is 6, so Right keeps 5 characters, b.txt.
			Name = Right(m_FileName, wInt - 1)
		End If
	End Get
End Property

Public ReadOnly Property Base(Optional ByVal FileName As String = "") As String
	Get
		If FileName <> "" Then
			m_FileName = FileName
		End If
		Dim wStr As String
		' Name() is called with no argument, so it reads the m_FileName just stored; b.txt gives b
		' and archive.tar.gz gives archive.tar.
		wStr = CommonFile.Name()
		If (InStrRev(wStr, ".", -1, CompareMethod.Text) = 0) Then
			Base = wStr
		Else
			Base = Left(wStr, InStrRev(wStr, ".", -1, CompareMethod.Text) - 1)
		End If
	End Get
End Property

Public ReadOnly Property Ext(Optional ByVal FileName As String = "") As String
	Get
		If FileName <> "" Then
			m_FileName = FileName
		End If
		' Only the name part is tested for a dot, so a dot in a folder alone, as in
		' C:\v1.0\readme, still yields "".
		If InStr(1, CommonFile.Name(), ".", CompareMethod.Text) = 0 Then
			Ext = ""
		Else
			' Takes the text after the last dot, and returns "" when the name has no dot.
			Ext = Right(m_FileName, InStr(1, StrReverse(m_FileName), ".", CompareMethod.Text) - 1)
		End If
	End Get
End Property

Public ReadOnly Property PathBase(Optional ByVal FileName As String = "") As String
	Get
		If FileName <> "" Then
			m_FileName = FileName
		End If
		PathBase = Path & "\" & Base
	End Get
End Property

Public ReadOnly Property ParentPath(Optional ByVal FileName As String = "") As String
	Get
		If FileName <> "" Then
			m_FileName = FileName
		End If
		If InStr(1, m_FileName, "\") = 0 Then
			ParentPath = ""
		Else
			' Same cut as Path; MakeFolder relies on it to step up one folder level.
			ParentPath = Left(m_FileName, Len(m_FileName) - InStr(1, StrReverse(m_FileName), "\"))
		End If
	End Get
End Property

Public ReadOnly Property Parent() As String
	Get
		If InStr(1, m_FileName, "\") = 0 Then
			Parent = ""
		Else
			' Takes the last folder name of Path: for C:\a\b.txt, Path is C:\a, the last backslash
			' is at 3 and Mid from 4 gives a.
			Parent = Mid(Path, InStrRev(Path, "\") + 1)
		End If
	End Get
End Property

Public Function File_OpenRead( _
  Optional ByVal FileName As String = "", _
  Optional ByRef FileType As ENUM_FILE_TYPE = CommonFile.ENUM_FILE_TYPE.FILE_TYPE_BINARY, _
  Optional ByRef Ofst As Short = 0 _
) As Integer

	Dim i As Integer

	' An empty FileName falls back to the current file in m_FileName.
	If FileName = "" Then FileName = m_FileName

	' The file number is taken before opening. If the open or a skipped line fails, the file is
	' closed and -1 is returned instead.
	File_OpenRead = FreeFile()

	On Error GoTo ErrorHandler

	Select Case FileType

		Case ENUM_FILE_TYPE.FILE_TYPE_BINARY

			FileOpen(File_OpenRead, FileName, OpenMode.Binary, OpenAccess.Read)

			Seek(File_OpenRead, 1)

		Case ENUM_FILE_TYPE.FILE_TYPE_TEXT

			FileOpen(File_OpenRead, FileName, OpenMode.Input, OpenAccess.Read)

			Seek(File_OpenRead, 1)

			Dim wStr As String

			' Ofst lines are read and discarded, so Ofst = 2 leaves the file positioned at its
			' third line.
			For i = 0 To Ofst - 1
				wStr = LineInput(File_OpenRead)
			Next

	End Select

	Exit Function
ErrorHandler:
	FileClose(File_OpenRead)
	Return ErrorHandler_FileOpen(FileName)

End Function

Public Function File_OpenWrite( _
  Optional ByRef FileName As String = "", _
  Optional ByRef FileType As ENUM_FILE_TYPE = CommonFile.ENUM_FILE_TYPE.FILE_TYPE_BINARY _
 ) As Integer

	File_OpenWrite = FreeFile()

	If FileName = "" Then FileName = m_FileName

	' Any existing file is deleted first so a binary write cannot leave old bytes past the new
	' end; a missing file raises an error that is ignored here.
	On Error Resume Next
	Kill(FileName)
	On Error GoTo 0
	On Error GoTo ErrorHandler

	Select Case FileType

		Case ENUM_FILE_TYPE.FILE_TYPE_BINARY
			FileOpen(File_OpenWrite, FileName, OpenMode.Binary, OpenAccess.Write)
		Case ENUM_FILE_TYPE.FILE_TYPE_TEXT
			' Text files use Output mode, which also starts an empty file.
			FileOpen(File_OpenWrite, FileName, OpenMode.Output, OpenAccess.Write)
	End Select

	Exit Function
ErrorHandler:
	Return ErrorHandler_FileOpen(FileName)

End Function

Public Function File_OpenAppend( _
  Optional ByRef FileName As String = "" _
) As Integer

	If FileName = "" Then FileName = m_FileName

	On Error GoTo ErrorHandler

	File_OpenAppend = FreeFile()
	' Append mode writes after existing content and creates the file when it is missing.
	FileOpen(File_OpenAppend, FileName, OpenMode.Append, OpenAccess.Write)

	Exit Function
ErrorHandler:
	Return ErrorHandler_FileOpen(FileName)

End Function

Public Function File_OpenReadBinary( _
  Optional ByRef FileName As String = "" _
) As Byte()

	Dim ret() As Byte, wHandle As Integer
	wHandle = File_OpenRead(FileName, ENUM_FILE_TYPE.FILE_TYPE_BINARY)
	' A file that cannot be opened gives Nothing, after File_OpenRead's message.
	If wHandle = -1 Then Return Nothing
	' Sizing the array to LOF - 1 gives exactly one element per byte, so FileGet fills the whole
	' file; a zero-byte file gives an empty array.
	ReDim Preserve ret((LOF(wHandle) - 1))
	FileGet(wHandle, ret)
	FileClose(wHandle)
	Return ret

End Function

Public Function File_OpenReadString( _
  Optional ByRef FileName As String = "", _
  Optional ByRef Ofst As Short = 0, _
  Optional ByRef FlgOsp As Boolean = False _
) As String


	Dim wLine As String = ""
	Dim wStr As String

	Dim wHandle As Integer
	wHandle = File_OpenRead(FileName, ENUM_FILE_TYPE.FILE_TYPE_TEXT, Ofst)
	If wHandle = -1 Then Return wLine

	' CRLF is added after every kept line, the last included: lines a, "", b give a CRLF CRLF b
	' CRLF, or a CRLF b CRLF with FlgOsp True.
	If FlgOsp = True Then

		'空行を除く

		While Not (EOF(wHandle))
			wStr = LineInput(wHandle)
			If wStr <> "" Then
				wLine &= wStr & vbCr & vbLf
			End If
		End While

	Else

		'空行を含む

		While Not (EOF(wHandle))
			wStr = LineInput(wHandle)
			wLine &= wStr & vbCr & vbLf
		End While

	End If

	FileClose(wHandle)

	Return wLine

End Function

Public Function File_OpenReadToken( _
  Optional ByRef FileName As String = "", _
  Optional ByRef Ofst As Short = 0, _
  Optional ByRef FlgWcm As Boolean = False, _
  Optional ByRef FlgWbl As Boolean = False _
) As String()

	Dim ret() As String = {}
	Dim wHandle As Integer
	wHandle = File_OpenRead(FileName, ENUM_FILE_TYPE.FILE_TYPE_TEXT, Ofst)
	If wHandle = -1 Then Return ret
	Dim i As Integer
	Dim wStr As String

	While Not (EOF(wHandle))
		wStr = LineInput(wHandle)
		' A line is dropped only when FlgWcm is set and it starts with // or FlgWbl is set and it
		' is empty; an indented // line is kept.
		If (((FlgWcm = False) Or (Left(wStr, 2) <> "//")) And ((FlgWbl = False) Or (wStr <> ""))) Then
			' The array grows by one element per kept line, so an empty or fully filtered file
			' returns the empty array.
			ReDim Preserve ret(i)
			ret(i) = wStr
			i += 1
		End If
	End While
	FileClose(wHandle)

	Return ret

End Function

'--- CSVデータから2次元配列の読み込み 引数：ファイル名、区切文字 , 、引用符読み込み True
Public Function File_OpenReadArrayCSV( _
  Optional ByVal FileName As String = "", _
  Optional ByVal Dlm As String = ",", _
  Optional ByVal FlgRpd As Boolean = False _
) As String(,)

	Dim ret(,) As String

	Dim Lines() As String = {}

	Dim wHandle As Integer
	wHandle = File_OpenRead(FileName, ENUM_FILE_TYPE.FILE_TYPE_TEXT)
	If wHandle = -1 Then Return Nothing
	Dim wStr As String
	Dim i, j As Integer
	Dim Cnts() As Integer = {}

	While Not (EOF(wHandle))
		wStr = LineInput(wHandle)
		CommonArr.AddStr(Lines, wStr)
		' Field counts use a plain Split, so a delimiter inside quotes still counts toward the
		' width.
		CommonArr.AddInt(Cnts, UBound(Split(Lines(UBound(Lines)), Dlm)) + 1)
	End While
	FileClose(wHandle)

	'２次元配列の作成
	Dim ColumnCnt As Integer = Cnts(CommonMath.Get_MaxInt(Cnts, Integer.MinValue))
	ReDim ret(ColumnCnt - 1, UBound(Lines))

	If FlgRpd = True Then

		For i = 0 To UBound(Lines)

			If Left(Lines(i), 1) = Dlm Then

				' A line starting with the delimiter gets two double-quote characters prepended,
				' making its first field an explicit empty quoted value.
				Lines(i) = """""" & Lines(i)

			End If

			' With FlgRpd True fields are split plainly on Dlm; otherwise Common.Get_Token is
			' given the double quote as both quote marks.
			Dim Line() As String = Split(Lines(i), Dlm)

			For j = 0 To UBound(Line)

				ret(j, i) = CommonStr.StrExcludeDblQuart(Line(j))

			Next

		Next

	Else

		For i = 0 To UBound(Lines)

			If Left(Lines(i), 1) = Dlm Then

				Lines(i) = """""" & Lines(i)

			End If

			Dim Line() As String = Common.Get_Token(Lines(i), Dlm, False, False, False, False, """", """", 1)

			For j = 0 To UBound(Line)

				ret(j, i) = CommonStr.StrExcludeDblQuart(Line(j))

			Next

		Next

	End If

	Return ret

End Function

'--- 文字列の書き込み
Public Sub File_OpenWriteString(Optional ByRef FileName As String = "", Optional ByRef Txt As String = "")

	Dim wHandle As Integer
	wHandle = File_OpenWrite(FileName, ENUM_FILE_TYPE.FILE_TYPE_TEXT)
	If wHandle = -1 Then Exit Sub

    ' PrintLine adds a line break after Txt, and File_OpenWrite has already removed any earlier
    ' file.
    PrintLine(wHandle, Txt)
	FileClose(wHandle)

End Sub

Public Sub MakeFolderAuto(ByRef FileName As String, ByRef RootFolder As String)

	'------------------------------------------------------------
	'-- フォルダ自動作成、データファイルの作成(ファイル名には使えない記号を
	'-- 全角に置換する) 

	Dim Number As Integer

	Dim wStr As String 'UTF16
	Dim wToken As String

	Dim wInt As Integer
	Dim wPos As Integer

	Dim wNow() As String

	Dim wBuf As String
	Dim wAmpNo As String = "①②③④⑤⑥⑦⑧⑨⑩" & _
						  "⑪⑫⑬⑭⑮⑯⑰⑱⑲⑳"

	Dim wHandle As Integer
	wHandle = File_OpenRead(FileName, ENUM_FILE_TYPE.FILE_TYPE_TEXT)
	' Without an outline the existing root folder is kept.
	If wHandle = -1 Then Exit Sub

	'既存のルートフォルダを全て削除
	File_Delete(RootFolder)
	MakeFolder(RootFolder)

	Dim Line() As String

	' An empty outline leaves the root empty.
	If Not EOF(wHandle) Then wStr = LineInput(wHandle)

	' Each pass handles the line read on the previous pass, then reads the next so its indent can
	' decide file or folder; the final line of the outline serves only as that lookahead, such as
	' an END line.
	While Not (EOF(wHandle))

		' The two comma-separated lists pair by position, turning characters not allowed in file
		' names into full-width ones; this is why the comment test below looks for full-width
		' slashes.
		wBuf = CommonStr.Replaces(wStr, "\,:,/,*,?,"",<,>,|", "￥,：,／,＊,？," & ChrW(&HFF02) & ",＜,＞,｜", ",")

		wStr = LineInput(wHandle)

		If (wBuf <> "") And _
		   (Left(wBuf, 2) <> "／／") Then

			'文字列あり
			wInt = Common.Get_Indent(wBuf, vbTab)

			'CR・LF・IndentTabの取り除き, Trim
			wToken = CommonStr.Get_Trim(wBuf)

            ' Resizing to the current indent drops deeper levels: indents 0, 1, 1, 0 for A, B, C,
            ' D make Line A, then A B, then A C, then D, so Join gives the path of the current
            ' ancestors.
            ReDim Preserve Line(wInt)
            ' wNow holds a comma list of names used at each level, and the same truncation clears
            ' the lists of deeper levels when the outline steps back out.
            ReDim Preserve wNow(wInt)

            While True

                ' A result other than -1 from HaveText is treated as a name already used at this
                ' level.
                If CommonArr.HaveText(wNow(wInt), wToken, ",", 0) <> -1 Then

                    '存在するので、
                    wPos = InStr(1, wAmpNo, Right(wToken, 1), CompareMethod.Binary)
                    If wPos <> 0 Then

                        '全置換リストに存在
                        wToken = Left(wToken, Len(wToken) - 1) & Mid(wAmpNo, wPos + 1, 1)

                    Else

                        '全置換リストに存在せず
                        wToken = wToken + "①"

                    End If

                Else

                    '存在しない

                    Exit While

                End If

            End While

            ' Number counts entries made so far: the first entry keeps its name and later ones get
            ' a prefix, so A, B, C become A, 1 B, 2 C.
            wToken = IIf(Number <> 0, Trim(CStr(Number)) & " ", "") & wToken

            Line(wInt) = wToken

            wBuf = RootFolder & "\" & Join(Line, "\")

            'ElmListに追加
            wNow(wInt) = CommonArr.AddText(wNow(wInt), wToken, ",")

            ' When the next line is not indented deeper, or is END in any case, this entry is a
            ' leaf and becomes a text file holding ElementDummy..; otherwise it becomes a folder.
            If (Common.Get_Indent(wStr, vbTab) <= wInt) Or _
              (UCase(wStr) = "END") Then '次の行の段落が同じ、上がり

                Dim i As Integer
                i = File_OpenWrite(wBuf, ENUM_FILE_TYPE.FILE_TYPE_TEXT)
                PrintLine(i, "ElementDummy..")
                FileClose(i)

            Else

                MakeFolder(wBuf)

            End If

            Number += 1

        End If

    End While

    FileClose(wHandle)

End Sub

Public Sub MakeFolder(ByRef fl As String)

    On Error GoTo ErrorCheck
    MkDir(fl)
    On Error GoTo 0
    If TellMakeFolder = True Then
        MsgBox("「 " & fl & " 」フォルダを作成しました。", MsgBoxStyle.Information)
    End If
    Exit Sub

ErrorCheck:

    ' Only error 76 is handled: the parent is created first, recursively, and then this folder;
    ' any other error ends the sub without a message.
    If Err.Number = 76 Then

		Dim wFile As String

		' ParentPath reads m_FileName, so the caller's current file is saved and restored around
		' its use.
		wFile = m_FileName
		m_FileName = fl

		Dim wPath As String
		wPath = ParentPath
		m_FileName = wFile

		If (wPath = "") Then
			Exit Sub
		End If

		' For C:\a\b\c with only C:\ present, this recurses to create C:\a, then C:\a\b, and
		' finally C:\a\b\c at the MkDir below.
		MakeFolder(wPath)

		On Error Resume Next

		MkDir(fl)

		If TellMakeFolder = True Then
			MsgBox("「 " & fl & " 」フォルダを作成しました。", MsgBoxStyle.Information)
		End If

		On Error GoTo 0

	End If

End Sub

'--- Log関連
Public Sub LogAdd( _
  Optional ByVal FileName As String = "", _
  Optional ByVal Mes As String = "" _
)

	' With no name given, the log is ログ.Log in Common.DataPath.
	If FileName = "" Then FileName = Common.DataPath & "\" & "ログ.Log"

	Dim wHandle As Integer
	wHandle = File_OpenAppend(FileName)
	If wHandle = -1 Then Exit Sub

	' Print adds no line break, so each message must carry its own separator.
	Print(wHandle, Mes)

	FileClose(wHandle)

End Sub

Public Sub LogReset( _
  Optional ByVal FileName As String = "" _
)

	If FileName = "" Then FileName = Common.DataPath & "\" & "ログ.Log"
	On Error Resume Next
	' Deleting a log that does not exist raises an error that is ignored.
	Kill(FileName)
	On Error GoTo 0

End Sub

Public Sub LogDisp(Optional ByVal FileName As String = "")

	If FileName = "" Then FileName = Common.DataPath & "\" & "ログ.Log"

	Common.LaunchApplication_by_File(FormMain, FileName, "", "", True)

End Sub

Public Sub MakeNullFile(ByRef FileName As String)

	Dim wHandle As Integer
	' Binary mode after File_OpenWrite's delete leaves a zero-length file.
	wHandle = File_OpenWrite(FileName)
	If wHandle = -1 Then Exit Sub
	FileClose(wHandle)

End Sub

'--- 隠し属性
Public Function GetFileList(ByVal Folder As String, _
							ByRef Pattern As String, _
							Optional ByRef Attr As FileAttribute = FileAttribute.Normal, _
							Optional ByRef FlgSub As Boolean = False, _
							Optional ByRef FlgPath As Boolean = True) As String()

	Dim i As Integer

	Dim ret() As String = {}
	Dim wList() As String = {}

	Dim wStr As String

	' Dir keeps one shared enumeration, continued by the argument-less Dir() calls below.
	wStr = Dir(Folder & "\" & Pattern, Attr)

	While wStr <> ""

		If (wStr <> ".") And (wStr <> "..") Then

			' When Attr is exactly Directory, only entries that are really folders are kept; for
			' other Attr values every match is kept, with Folder\ prepended when FlgPath is True.
			If (Attr <> FileAttribute.Directory) Or (GetAttr(Folder & "\" & wStr) And FileAttribute.Directory) = FileAttribute.Directory Then 'dirではすでにdir属性があるかを判定するだけでディレクトリの取得はできない
				CommonArr.AddStr(ret, IIf(FlgPath = True, Folder & "\", "") & wStr)
			End If

		End If

		wStr = Dir()

	End While

	If FlgSub = True Then

		' Subfolders are collected into wList in a separate pass, and recursion waits until this
		' loop ends, because a nested Dir call would restart the shared enumeration.
		wStr = Dir(Folder & "\", FileAttribute.Directory)

		While wStr <> ""

			If (wStr <> ".") And (wStr <> "..") Then

				If (GetAttr(Folder & "\" & wStr) And FileAttribute.Directory) = FileAttribute.Directory Then 'dirではすでにdir属性があるかを判定するだけでディレクトリの取得はできない
					CommonArr.AddStr(wList, Folder & "\" & wStr)
				End If

			End If

			wStr = Dir()

		End While

		If Not (IsNothing(wList)) Then

			For i = 0 To UBound(wList)

				' Each subfolder is searched with FlgSub True, so results come from the whole
				' tree, this folder's matches first.
				ret = Common.Merge_List_String(ret, GetFileList(wList(i), Pattern, Attr, True, FlgPath))

			Next

		End If

	End If

	Return ret

End Function

Public Function GetFile1st(ByRef List() As String) As String

	For i As Integer = 0 To UBound(List)

		' File.Exists is False for folders, so the first entry that is an existing file is
		' returned; an empty list or no match gives "".
		If System.IO.File.Exists(List(i)) Then

			Return List(i)

		End If

	Next

	Return ""

End Function

End Module
