''' <summary>
''' Walks a directory tree depth-first and finds folders that hold no files and no subfolders, then
''' lists, confirms or deletes them according to the chosen action. The public Scan normalises the
''' root path, resets the counter and sets the console title, then hands off to the private
''' recursive overload. Afterwards it clears the progress line, prints the count and restores the
''' title. Children are handled before their parent, so a folder emptied by deleting its empty
''' subfolders is caught in the same pass. mParam is shared by all calls, and a "t" reply switches
''' its Action for the rest of the walk.
''' </summary>
Public Class ClsAnalyse
    Dim mParam As TParams
    Dim mNbDir As Integer = 0 'Nombre de dossiers vides trouves

    Friend Sub Scan(ByVal pParam As MdlMain.TParams)
        mParam = pParam
        ' Made absolute so the root matches the start of each DirectoryInfo.FullName, which
        ' WriteActDir strips off by length.
        mParam.Path = IO.Path.GetFullPath(mParam.Path)
        ' Reset so a second Scan on the same instance counts from zero.
        mNbDir = 0

        'Affiche les informations dans la console
        Dim tStr As String = Console.Title
        ' The previous title was saved in tStr just above and is put back once the scan ends.
        Console.Title = "Analyse du répertoire " & Chr(34) & mParam.Path & Chr(34) & " et de ses sous dossiers"
        Console.WriteLine("Chemin analysé : " & mParam.Path)
        Console.WriteLine()
        Console.WriteLine()

        'Lance l'analyse
        Scan(New IO.DirectoryInfo(mParam.Path))

        ' 79 spaces overwrite the progress line, which WriteActDir writes without a newline,
        ' before the total is printed.
        Console.CursorLeft = 0
        Dim st As New System.Text.StringBuilder
        For i As Integer = 1 To 79
            st.Append(" ")
        Next
        Console.Write(st.ToString) 'efface la ligne actuellement écrite
        Console.CursorLeft = 0
        Console.WriteLine()
        Console.WriteLine("Nombre de répertoires trouvés : " & mNbDir)
        Console.Title = tStr
    End Sub

    Private Sub Scan(ByVal pDirectory As IO.DirectoryInfo)
        Try
            'Scan de tous les répertoires
            Dim diTab() As IO.DirectoryInfo = pDirectory.GetDirectories
            ' Recursing first means a parent holding only an empty child B sees B already deleted
            ' when its own check runs below.
            For Each di As IO.DirectoryInfo In diTab
                Scan(di)
            Next

            Console.CursorLeft = 0

            WriteActDir(pDirectory.FullName)

            'Si aucun fichier ou répertoire trouvé on supprime
            If pDirectory.GetDirectories.Length + pDirectory.GetFiles.Length = 0 Then

                ' Reached only when a fresh listing, taken after the children were handled, shows
                ' zero entries, so deletions made during recursion are counted.
                Console.CursorLeft = 0
                Dim st As New System.Text.StringBuilder
                For i As Integer = 1 To 79
                    st.Append(" ")
                Next
                Console.Write(st.ToString) 'efface la ligne actuellement écrite

                Console.CursorLeft = 0

                ' Analyse only lists and counts, NoConfirm deletes without asking, and any other
                ' value, such as None, leaves the folder untouched.
                Select Case mParam.Action
                    Case EAction.Analyse
                        Console.WriteLine(pDirectory.FullName)
                        mNbDir += 1

                    Case EAction.Confirm
                        Do
                            Console.Write(pDirectory.FullName & " (Oui/Non/Tous) : ")
                            ' Replies are case-insensitive, and any answer other than o, n or t
                            ' asks again. A "t" reply switches mParam.Action to NoConfirm, so
                            ' every later empty folder in the walk is deleted without a prompt.
                            Select Case Console.ReadLine.ToLower
                                Case "o" : pDirectory.Delete() : mNbDir += 1
                                    Exit Do
                                Case "n" : Exit Do
                                Case "t" : mParam.Action = EAction.NoConfirm : pDirectory.Delete() : mNbDir += 1
                                    Exit Do
                            End Select
                        Loop

                    Case EAction.NoConfirm
                        Console.WriteLine(pDirectory.FullName)
                        pDirectory.Delete()
                        mNbDir += 1

                    Case Else
                        'rien à faire
                End Select


            End If
        Catch ex As IO.IOException
            ' Only the message is printed, and the rest of this folder is skipped. The caller's
            ' loop goes on with the sibling folders.
            Console.WriteLine(ex.Message)
        Catch ex As Exception
            ' Other errors, such as access denied, are reported with the exit code set to 255, and
            ' the walk continues with the siblings.
            MdlMain.ShowExceptionMsg(ex, "Erreur lors de l'analyse du répertoire")
        End Try
    End Sub

    Private Sub WriteActDir(ByVal pDir As String)
        Dim dStr As String = "Actuellement : "
        ' 79 minus the 15-character prefix leaves 64 columns for the relative path.
        Dim iMax As Integer = 79 - dStr.Length
        pDir = pDir.Substring(mParam.Path.Length)

        ' If the last backslash falls past column 64, nothing is written for this folder.
        If pDir.LastIndexOf("\"c) > iMax Then Exit Sub

        ' The path is cut or padded to exactly 64 characters, so each write fully covers the
        ' previous, longer text on the same line.
        If pDir.Length > iMax Then
            pDir = Left(pDir, iMax)
        Else
            Do While pDir.Length < iMax : pDir &= " " : Loop
        End If

        Console.Write(dStr & pDir)


    End Sub

End Class
