Imports DotblogWebData.DotblogWData
Public Class DotblogbSecurity

    ''' <summary>
    ''' Returns True only when a datAuthor row matches both the name and the password and CheckEval
    ''' also passes; the matched auAuthor is copied into Temp, so an empty Temp after reading means
    ''' no match.
    ''' </summary>
    Public Function CheckUsers(ByVal UserName As String, ByVal Password As String) As Boolean
        Dim dwData As New DotblogWebData.DotblogWData()

        Dim Temp As String = ""
        dwData.SQLString = "SELECT auAuthor, auPassword FROM datAuthor WHERE auAuthor='" & Replace(UserName, "'", "''") & "' AND auPassword='" & Replace(Password, "'", "''") & "'"
        dwData.OpenBasicReader()
        While dwData.dtrWD.Read()
            Temp = dwData.dtrWD("auAuthor")
        End While
        dwData.CloseBasicReader()

        ' A missing row, or a matched row whose auAuthor is empty, leaves Temp shorter than one
        ' character and rejects the login.
        If Len(Temp) < 1 Then
            Return False
        End If
        ' Even correct credentials are refused once CheckEval returns False.
        If CheckEval() Then

        Else
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Returns the auLevel of the last row read; when no author matches, Temp keeps the Integer
    ''' default of 0.
    ''' </summary>
    Public Function CheckPermissions(ByVal UserName As String) As Integer

        Dim dwData As New DotblogWebData.DotblogWData()

        Dim Temp As Integer
        dwData.SQLString = "SELECT auAuthor, auLevel FROM datAuthor WHERE auAuthor='" & Replace(UserName, "'", "''") & "'"
        dwData.OpenBasicReader()
        While dwData.dtrWD.Read()
            Temp = dwData.dtrWD("auLevel")
        End While
        dwData.CloseBasicReader()
        Return Temp

    End Function

    Public Function CheckUnitPermissions(ByVal PostID As String, ByVal UserName As String) As Boolean

        Dim dwData As New DotblogWebData.DotblogWData()

        ' Starts as False, so a PostID with no datEntry row denies access; any row whose enAuthor
        ' equals UserName grants it.
        CheckUnitPermissions = False
        dwData.SQLString = "SELECT datEntryID, enAuthor FROM datEntry WHERE datEntryID = '" & Replace(PostID, "'", "''") & "'"
        dwData.OpenBasicReader()
        While dwData.dtrWD.Read()
            If dwData.dtrWD("enAuthor") = UserName Then
                CheckUnitPermissions = True
            End If
        End While
        dwData.CloseBasicReader()

    End Function

    Public Function CheckEval() As Boolean
        'This function checks to make sure that the evaluation version of dotblog
        'allows access

        Dim dwData As New DotblogWebData.DotblogWData()
        ' Stays 0 if the reader yields no rows.
        Dim NumberOfEntires As Integer

        dwData.SQLString = "SELECT COUNT(datEntryID) AS EntryCount FROM datEntry"
        dwData.OpenBasicReader()
        While dwData.dtrWD.Read()
            NumberOfEntires = dwData.dtrWD("EntryCount")
        End While
        dwData.CloseBasicReader()

        ' Counts 0 through 49 allow access; 50 or more deny it, so exactly 50 entries returns
        ' False.
        If NumberOfEntires > 49 Then
            Return False
        Else
            Return True
        End If

    End Function

End Class
