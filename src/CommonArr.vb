''' <summary>
''' Keeps growable arrays of several element types, grown or shrunk one slot at a time with ReDim
''' Preserve, plus searches over arrays and delimited text. An empty list is Nothing: the Add and
''' Ins routines accept Nothing and create a one-element array, and the Del routines set the list
''' back to Nothing when its last element is removed. Callers should therefore test for Nothing
''' rather than for zero length. The Have searches return the first matching index, or -1 when
''' nothing matches or the list is Nothing. The Ins routines shift elements toward the end to open a
''' slot, and the Del routines shift them back to close it.
''' </summary>
Module CommonArr
    Sub AddBool(ByRef List() As Boolean, ByVal Flg As Boolean)

        ' UBound throws when List is Nothing, which jumps to ErrorHandler and starts a new
        ' one-element array; the same pattern is used by AddByt, AddSng, AddDbl, AddDate and the
        ' Ins routines.
        On Error GoTo ErrorHandler
        ReDim Preserve List(UBound(List) + 1)
        ' Error trapping is switched off once the array has grown, so any later error is not
        ' turned into a silent reset of the list.
        On Error GoTo 0
        List(UBound(List)) = Flg
         
        Exit Sub
ErrorHandler:
        ReDim List(0)
        List(0) = Flg
    End Sub
    Sub AddByt(ByRef List() As Byte, ByVal Num As Byte)

        On Error GoTo ErrorHandler
        ReDim Preserve List(UBound(List) + 1)
        On Error GoTo 0
        List(UBound(List)) = Num
         
        Exit Sub
ErrorHandler:
        ReDim List(0)
        List(0) = Num
    End Sub
    Sub AddInt(ByRef List() As Integer, ByVal Num As Integer)
        ' AddInt, AddLng, AddStr and AddRct test for Nothing explicitly instead of trapping the
        ' UBound error, but the result is the same.
        If IsNothing(List) Then
            ReDim List(0)
        Else
            ReDim Preserve List(UBound(List) + 1)
        End If
        List(UBound(List)) = Num
    End Sub
    Sub AddLng(ByRef List() As Int64, ByVal Num As Int64)
        If IsNothing(List) Then
            ReDim List(0)
        Else
            ReDim Preserve List(UBound(List) + 1)
        End If
        List(UBound(List)) = Num
    End Sub
    Sub AddSng(ByRef List() As Single, ByVal Num As Single)

        On Error GoTo ErrorHandler
        ReDim Preserve List(UBound(List) + 1)
        On Error GoTo 0
        List(UBound(List)) = Num
         
        Exit Sub
ErrorHandler:
        ReDim List(0)
        List(0) = Num
    End Sub
    Sub AddDbl(ByRef List() As Double, ByVal Num As Double)

        On Error GoTo ErrorHandler
        ReDim Preserve List(UBound(List) + 1)
        On Error GoTo 0
        List(UBound(List)) = Num
         
        Exit Sub
ErrorHandler:
        ReDim List(0)
        List(0) = Num
    End Sub
    Sub AddDate(ByRef List() As Date, ByVal Dat As Date)

        On Error GoTo ErrorHandler
        ReDim Preserve List(UBound(List) + 1)
        On Error GoTo 0
        List(UBound(List)) = Dat
         
        Exit Sub
ErrorHandler:
        ReDim List(0)
        List(0) = Dat
    End Sub
    Sub AddStr(ByRef List() As String, ByVal St As String)
        If IsNothing(List) Then
            ReDim List(0)
        Else
            ReDim Preserve List(UBound(List) + 1)
        End If
        List(UBound(List)) = St
    End Sub
    ''' <summary>
    ''' Appends St as a new field of a Dlm-separated string, for example AddText("a,b", "c") returns
    ''' "a,b,c"; an empty Txt returns St alone, with no leading delimiter.
    ''' </summary>
    Function AddText(ByVal Txt As String, ByVal St As String, Optional ByVal Dlm As String = ",") As String
        If Txt = "" Then
            Txt = St
        Else
            Dim List() As String = Split(Txt, Dlm)
            AddStr(List, St)
            Txt = Join(List, Dlm)
        End If

        AddText = Txt
    End Function
    Sub AddRct(ByRef List() As Rectangle, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)

        If IsNothing(List) Then
            ReDim List(0)
        Else
            ReDim Preserve List(UBound(List) + 1)
        End If
        ' Rectangle is a structure, so its fields are set on the new array element itself.
        With List(UBound(List))
            .X = X
            .Y = Y
            .Width = Width
            .Height = Height
        End With

    End Sub

    Sub AddIntUnique(ByRef List() As Integer, ByVal Num As Integer)
        If IsNothing(List) Then
            AddInt(List, Num)
        Else

            ' After Exit For, L keeps the index of the match; if the loop runs to completion, L
            ' ends at UBound + 1, which is the only case that appends. For example, {4,7} with Num
            ' 9 leaves L = 2 and adds 9, but Num 7 leaves L = 1 and adds nothing.
            Dim L As Integer
            For L = 0 To UBound(List)
                If List(L) = Num Then Exit For
            Next
            If L = UBound(List) + 1 Then AddInt(List, Num)
        End If
    End Sub
    Sub AddLngUnique(ByRef List() As Int64, ByVal Num As Int64)
        If IsNothing(List) Then
            AddLng(List, Num)
        Else
            Dim L As Integer
            For L = 0 To UBound(List)
                If List(L) = Num Then Exit For
            Next
            If L = UBound(List) + 1 Then AddLng(List, Num)
        End If
    End Sub

    ''' <summary>
    ''' Inserts so that the new value ends up at index Pos. For example, {a,b,c} with Pos 1 grows to
    ''' four slots, copies c to 3 and b to 2, then writes the value at 1, giving {a,X,b,c}.
    ''' </summary>
    Sub InsBool(ByRef List() As Boolean, ByVal Flg As Boolean, Optional ByVal Pos As Integer = 0)

        On Error GoTo ErrorHandler
        ReDim Preserve List(UBound(List) + 1)
        On Error GoTo 0
        ' A Pos past the end is clamped to the new last index, so the value is appended.
        If UBound(List) < Pos Then Pos = UBound(List)
        For ii As Integer = UBound(List) To Pos + 1 Step -1
            List(ii) = List(ii - 1)
        Next
        List(Pos) = Flg
         
        Exit Sub
ErrorHandler:
        ReDim List(0)
        List(0) = Flg
    End Sub
    Sub InsInt(ByRef List() As Integer, ByVal St As Integer, Optional ByVal Pos As Integer = 0)

        On Error GoTo ErrorHandler
        ReDim Preserve List(UBound(List) + 1)
        On Error GoTo 0
        If UBound(List) < Pos Then Pos = UBound(List)
        For ii As Integer = UBound(List) To Pos + 1 Step -1
            List(ii) = List(ii - 1)
        Next
        List(Pos) = St
         
        Exit Sub
ErrorHandler:
        ReDim List(0)
        List(0) = St
    End Sub
    Sub InsLng(ByRef List() As Int64, ByVal Num As Int64, Optional ByVal Pos As Integer = 0)

        On Error GoTo ErrorHandler
        ReDim Preserve List(UBound(List) + 1)
        On Error GoTo 0
        If UBound(List) < Pos Then Pos = UBound(List)
        For ii As Integer = UBound(List) To Pos + 1 Step -1
            List(ii) = List(ii - 1)
        Next
        List(Pos) = Num
         
        Exit Sub
ErrorHandler:
        ReDim List(0)
        List(0) = Num
    End Sub
    Sub InsStr(ByRef List() As String, ByVal St As String, Optional ByVal Pos As Integer = 0)

        On Error GoTo ErrorHandler
        ReDim Preserve List(UBound(List) + 1)
        On Error GoTo 0
        If UBound(List) < Pos Then Pos = UBound(List)
        For ii As Integer = UBound(List) To Pos + 1 Step -1
            List(ii) = List(ii - 1)
        Next
        List(Pos) = St
         
        Exit Sub
ErrorHandler:
        ReDim List(0)
        List(0) = St
    End Sub
    ''' <summary>
    ''' Returns a new array holding List(Start) through List(Final) inclusive; Start 2 and Final 4
    ''' gives three elements.
    ''' </summary>
    Function ClipStr(List() As String, ByVal Start As Integer, ByVal Final As Integer) As String()
        Dim Result(Final - Start) As String
        For ii As Integer = 0 To UBound(Result)
            Result(ii) = List(Start + ii)
        Next
        ClipStr = Result
    End Function

    ''' <summary>
    ''' A list with a single element becomes Nothing whatever Num is; otherwise later elements move
    ''' down one place and the last slot is dropped. DelInt, DelLng, DelSng, DelDbl and DelStr
    ''' follow the same steps.
    ''' </summary>
    Sub DelBool(ByRef List() As Boolean, ByVal Num As Integer)
        If UBound(List) <= 0 Then
            List = Nothing
        Else
            For ii As Integer = Num To UBound(List) - 1
                List(ii) = List(ii + 1)
            Next
            ReDim Preserve List(UBound(List) - 1)
        End If
    End Sub
    Sub DelInt(ByRef List() As Integer, ByVal Num As Integer)
        If UBound(List) <= 0 Then
            List = Nothing
        Else
            For ii As Integer = Num To UBound(List) - 1
                List(ii) = List(ii + 1)
            Next
            ReDim Preserve List(UBound(List) - 1)
        End If
    End Sub
    ''' <summary>
    ''' Removes the first element equal to Con, or every such element when FlgAll is True; List must
    ''' not be Nothing on entry, because UBound is read directly.
    ''' </summary>
    Sub DelIntContent(ByRef List() As Integer, ByVal Con As Integer, Optional ByVal FlgAll As Boolean = False)
        Do
            Dim pos As Integer = -1
            For ii As Integer = 0 To UBound(List)
                If List(ii) = Con Then
                    pos = ii
                    Exit For
                End If
            Next
            ' No match left, so the list is unchanged from here on.
            If pos = -1 Then Exit Do
            ' Removing the only remaining element empties the list to Nothing, since ReDim
            ' Preserve to -1 would not give the Nothing that callers test for.
            If UBound(List) = 0 And List(0) = Con Then
                List = Nothing
                Exit Sub
            End If
            For ii As Integer = pos To UBound(List) - 1
                List(ii) = List(ii + 1)
            Next
            ReDim Preserve List(UBound(List) - 1)
            If FlgAll = False Then Exit Do
        Loop
    End Sub
    ''' <summary>
    ''' Removes indices Start through Final inclusive. For example, six elements with Start 1 and
    ''' Final 2 copy 3, 4 and 5 into 1, 2 and 3, then shrink to four elements. A list of one element
    ''' or fewer becomes Nothing regardless of the range.
    ''' </summary>
    Sub DelIntRange(ByRef List() As Integer, ByVal Start As Integer, ByVal Final As Integer)
        If UBound(List) <= 0 Then
            List = Nothing
        Else
            For ii As Integer = 0 To UBound(List) - Final - 1
                List(Start + ii) = List(Final + ii + 1)
            Next
            ReDim Preserve List(UBound(List) - (Final - Start + 1))
        End If
    End Sub
    Sub DelLng(ByRef List() As Int64, ByVal Num As Integer)
        If UBound(List) <= 0 Then
            List = Nothing
        Else
            For ii As Integer = Num To UBound(List) - 1
                List(ii) = List(ii + 1)
            Next
            ReDim Preserve List(UBound(List) - 1)
        End If
    End Sub
    Sub DelLngContent(ByRef List() As Int64, ByVal Con As Int64, Optional ByVal FlgAll As Boolean = False)
        Do
            Dim pos As Integer = -1
            For ii As Integer = 0 To UBound(List)
                If List(ii) = Con Then
                    pos = ii
                    Exit For
                End If
            Next
            If pos = -1 Then Exit Do
            If UBound(List) = 0 And List(0) = Con Then
                List = Nothing
                Exit Sub
            End If
            For ii As Integer = pos To UBound(List) - 1
                List(ii) = List(ii + 1)
            Next
            ReDim Preserve List(UBound(List) - 1)
            If FlgAll = False Then Exit Do
        Loop
    End Sub
    Sub DelSng(ByRef List() As Single, ByVal Num As Integer)
        If UBound(List) <= 0 Then
            List = Nothing
        Else
            For ii As Integer = Num To UBound(List) - 1
                List(ii) = List(ii + 1)
            Next
            ReDim Preserve List(UBound(List) - 1)
        End If
    End Sub
    Sub DelDbl(ByRef List() As Double, ByVal Num As Integer)
        If UBound(List) <= 0 Then
            List = Nothing
        Else
            For ii As Integer = Num To UBound(List) - 1
                List(ii) = List(ii + 1)
            Next
            ReDim Preserve List(UBound(List) - 1)
        End If
    End Sub
    Sub DelStr(ByRef List() As String, ByVal Num As Integer)
        If UBound(List) <= 0 Then
            List = Nothing
        Else
            For ii As Integer = Num To UBound(List) - 1
                List(ii) = List(ii + 1)
            Next
            ReDim Preserve List(UBound(List) - 1)
        End If
    End Sub
    Sub DelStrRange(ByRef List() As String, ByVal Start As Integer, ByVal Final As Integer)
        If UBound(List) <= 0 Then
            List = Nothing
        Else
            For ii As Integer = 0 To UBound(List) - Final - 1
                List(Start + ii) = List(Final + ii + 1)
            Next
            ReDim Preserve List(UBound(List) - (Final - Start + 1))
        End If
    End Sub
    Sub DelStrContent(ByRef List() As String, ByVal St As String, Optional ByVal FlgAll As Boolean = False)
        Do
            Dim pos As Integer = -1
            For ii As Integer = 0 To UBound(List)
                If List(ii) = St Then
                    pos = ii
                    Exit For
                End If
            Next
            ' Unlike the Integer and Int64 versions this leaves the sub directly, which ends the
            ' routine just as Exit Do would.
            If pos = -1 Then Exit Sub
            If UBound(List) = 0 And List(0) = St Then
                List = Nothing
                Exit Sub
            End If
            For ii As Integer = pos To UBound(List) - 1
                List(ii) = List(ii + 1)
            Next
            ReDim Preserve List(UBound(List) - 1)
            If FlgAll = False Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Returns the first index holding Flg as Int64, or -1; HaveStr uses the same linear scan with
    ''' string equality.
    ''' </summary>
    Function HaveBool(ByVal List() As Boolean, ByVal Flg As Boolean) As Int64
        Dim Result As Int64 = -1
        If IsNothing(List) Then Return Result
        For ii As Integer = 0 To UBound(List)
            If List(ii) = Flg Then

                Result = ii
                Exit For
            End If
        Next
        HaveBool = Result
    End Function
    Function HaveInt(ByVal List() As Integer, ByVal Num As Integer) As Integer
        If IsNothing(List) Then Return -1
        ' Array.IndexOf returns -1 when Num is absent, which matches the -1 used for a Nothing
        ' list.
        Return Array.IndexOf(List, Num)
    End Function
    Function HaveLng(ByVal List() As Int64, ByVal Num As Int64) As Integer
        If IsNothing(List) Then Return -1
        Return Array.IndexOf(List, Num)
    End Function
    Function HaveStr(ByVal List() As String, ByVal ss As String) As Int64
        Dim Result As Int64 = -1
        If IsNothing(List) Then Return Result
        For ii As Integer = 0 To UBound(List)
            If List(ii) = ss Then

                Result = ii
                Exit For
            End If
        Next
        HaveStr = Result
    End Function
    ''' <summary>
    ''' Here ss is the Like pattern tested against each entry, for example "ab*" matches "abc".
    ''' </summary>
    Function HaveStrWild(ByVal List() As String, ByVal ss As String) As Int64
        Dim Result As Int64 = -1
        If IsNothing(List) Then Return Result
        For ii As Integer = 0 To UBound(List)
            If List(ii) Like ss Then

                Result = ii
                Exit For
            End If
        Next
        HaveStrWild = Result
    End Function
    ''' <summary>
    ''' The roles are reversed: each list entry is a Like pattern and ss is the text tested against
    ''' it.
    ''' </summary>
    Function HaveStrWildList(ByVal List() As String, ByVal ss As String) As Int64
        Dim Result As Int64 = -1
        If IsNothing(List) Then Return Result
        For ii As Integer = 0 To UBound(List)
            If ss Like List(ii) Then

                Result = ii
                Exit For
            End If
        Next
        HaveStrWildList = Result
    End Function
    ''' <summary>
    ''' Evaluates an expression such as "(a&amp;b)|c" against List: every token that is not a
    ''' parenthesis, &amp; or | is replaced by T when HaveStr finds it in List and by F otherwise.
    ''' The rebuilt string, for example "(T&amp;F)|T", is passed to CommonMath.Compare, and its
    ''' result decides the return value.
    ''' </summary>
    Function HaveStrLogic(ByVal List() As String, ByVal ss As String) As Boolean
        Dim Result As Boolean = False
        If IsNothing(List) Then Exit Function

        Dim lst() As String = Common.Get_Token(ss, "()&|", True, False, True, False, "(", ")", 1)
        For ii As Integer = 0 To UBound(lst)
            ' The single-character class pattern leaves the operator and bracket tokens unchanged,
            ' so the expression structure survives the rewrite.
            If Not lst(ii) Like "[()&|]" Then
                If HaveStr(List, lst(ii)) <> -1 Then
                    lst(ii) = "T"
                Else
                    lst(ii) = "F"
                End If
            End If

        Next
        If CommonMath.Compare(Join(lst, "")) Then

            Result = True
        End If

        HaveStrLogic = Result
    End Function
    ''' <summary>
    ''' Splits Txt on Dlm and returns the index of the first field equal to ss at or after Ofs, or
    ''' -1; Txt is read only, even though it is passed ByRef.
    ''' </summary>
    Function HaveText(ByRef Txt As String, ByVal ss As String, Optional ByVal Dlm As String = ",", Optional ByVal Ofs As Integer = 0) As Int64
        Dim List() As String = Split(Txt, Dlm)
        For ii As Integer = Ofs To UBound(List)
            If List(ii) = ss Then
                Return ii
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same as HaveText, except ss is a Like pattern applied to each field.
    ''' </summary>
    Function HaveTextWild(ByRef Txt As String, ByVal ss As String, Optional ByVal Dlm As String = ",", Optional ByVal Ofs As Integer = 0) As Int64
        Dim List() As String = Split(Txt, Dlm)
        For ii As Integer = Ofs To UBound(List)
            If List(ii) Like ss Then
                Return ii
            End If
        Next
        Return -1
    End Function

End Module
