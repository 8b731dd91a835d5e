' Entry point of a console tool that turns the command-line switches into a TParams value, checks
' them and passes them to ClsAnalyse.Scan. The switches are /d or /f for the type, /a, /y or /-y
' for the action, and one bare argument for the path. Every exit path returns CodeReturn as the
' process exit code. It stays 0 unless ShowExceptionMsg has run. Help text comes from an embedded
' resource and is shown when no arguments are given, when any argument contains "?", or when a
' check fails.
Imports System.IO
Imports System.Text

Module MdlMain

    ''' <summary>
    ''' Module-level, so errors reported during ClsAnalyse's scan also change the final exit code:
    ''' 255 after a reported exception, 254 if reporting itself failed.
    ''' </summary>
    Public CodeReturn As Integer = 0

    Public Function Main(ByVal pStr() As String) As Integer
        Try
            Console.WriteLine("EmptyDir by LanvoZo (auteur@mail.example En/Fr) on VB.NET2")
            If Help(pStr) Then Return CodeReturn

            Dim vParam As New TParams
            vParam.Path = ""
            vParam.Action = EAction.None
            vParam.TypeAnalyse = ETypeAnalyse.NonDef

            'Verification des parametres rentrés par l'utilisateur
            For i As Integer = 0 To pStr.Length - 1
                ' Switches are case-insensitive and combined with Or, so a repeated switch such as
                ' "/a /a" still gives 8.
                Select Case pStr(i).ToLower
                    Case "/d" : vParam.TypeAnalyse = vParam.TypeAnalyse Or ETypeAnalyse.Directory
                    Case "/f" : vParam.TypeAnalyse = vParam.TypeAnalyse Or ETypeAnalyse.File
                    Case "/a" : vParam.Action = vParam.Action Or EAction.Analyse
                    Case "/y" : vParam.Action = vParam.Action Or EAction.Confirm
                    Case "/-y" : vParam.Action = vParam.Action Or EAction.NoConfirm
                    Case Else
                        ' The first non-switch argument becomes the path. A second one is rejected
                        ' with help.
                        If vParam.Path = "" Then
                            vParam.Path = pStr(i)
                        Else
                            ShowHelp("Parametre non valide dans la ligne de commande : " & Chr(34) & pStr(i) & Chr(34))
                            Return CodeReturn
                        End If
                End Select
            Next

            ' x And (x - 1) clears the lowest set bit, so a nonzero result means several actions
            ' were given. For example, /a /y gives 12 And 11 = 8, which is rejected, while /a
            ' alone gives 8 And 7 = 0. None is also rejected, so exactly one action is required.
            If (vParam.Action And (vParam.Action - 1)) <> 0 Or vParam.Action = EAction.None Then
                ShowHelp("/a, /-y et /y ne peuvent pas etre utiliser en meme temps")
                Return CodeReturn
            End If

            ' The same single-bit test requires exactly one of /d and /f.
            If (vParam.TypeAnalyse And (vParam.TypeAnalyse - 1)) <> 0 Or vParam.TypeAnalyse = ETypeAnalyse.NonDef Then
                ShowHelp("/d et /f ne peuvent pas etre utiliser en meme temps")
                Return CodeReturn
            End If

            ' A path holding any of these characters is refused. With no path at all, Path stays
            ' empty and GetFullPath in Scan throws, which lands in the catch below.
            Dim tab() As String = {"/", ";", "?", "*", "+"}
            For i As Integer = 0 To tab.Length - 1
                If vParam.Path.Contains(tab(i)) Then
                    ShowHelp("Parametre 'nom de fichier/dossier' incorrecte : " & Chr(34) & vParam.Path & Chr(34))
                    Return CodeReturn
                End If
            Next

            Console.WriteLine("")
            Dim vAnalyse As New ClsAnalyse
            vAnalyse.Scan(vParam)

            Console.WriteLine("")
            Console.WriteLine("Fin de l'analyse")

        Catch ex As Exception
            ShowExceptionMsg(ex, "Exception non gérée")
        End Try
        Return CodeReturn
    End Function

    ''' <summary>
    ''' Values are distinct powers of two so they can be combined with Or and checked with the
    ''' single-bit test.
    ''' </summary>
    Public Enum ETypeAnalyse
        NonDef = 0
        Directory = 2
        File = 4
    End Enum

    Public Enum EAction
        None = 0
        NoConfirm = 2
        Confirm = 4
        Analyse = 8
    End Enum

    ''' <summary>
    ''' As a structure it is copied into ClsAnalyse, so the Action change made there after a "t"
    ''' reply does not reach vParam here.
    ''' </summary>
    Public Structure TParams
        Dim TypeAnalyse As ETypeAnalyse
        Dim Action As EAction
        Dim Path As String
    End Structure

    '----------------------------------------------------------------------------

    Private Function Help(ByVal pStr() As String) As Boolean
        Dim lHelp As Boolean = False

        lHelp = pStr.Length = 0

        If Not lHelp Then
            For i As Integer = 0 To pStr.Length - 1
                ' Any "?" anywhere counts, for example "/?" or "a?b".
                If pStr(i).IndexOf("?"c) > -1 Then lHelp = True : Exit For
            Next
        End If

        If lHelp Then ShowHelp()
        Return lHelp

    End Function

    Private Sub ShowHelp(Optional ByVal pStr As String = "")
        Try
            ' Blank lines surround a non-empty message. An empty message still prints one empty
            ' line.
            If pStr <> "" Then Console.WriteLine("")
            Console.WriteLine(pStr)
            If pStr <> "" Then Console.WriteLine("")

            ' Création d'un objet à partir du modèle actuel
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            ' When the resource is absent, GetManifestResourceStream returns Nothing and reading
            ' Length throws the NullReferenceException handled below.
            Using myStream As Stream = assembly.GetManifestResourceStream("EmptyDir.HelpFile.txt")

                ' An upper bound of Length - 1 gives a buffer of exactly Length bytes.
                Dim byteArray() As Byte = New Byte(CInt(myStream.Length - 1)) {}

                ' Lecture du binaire
                myStream.Read(byteArray, 0, byteArray.Length)

                Console.WriteLine(ConvertByteArrayToString(byteArray))
            End Using

        Catch ex As Exception
            ' A missing resource prints a short note and leaves CodeReturn alone. Any other error
            ' goes through ShowExceptionMsg and sets 255.
            If TypeOf ex Is NullReferenceException Then
                Console.WriteLine("Impossible d'afficher le message d'aide, le fichier HelpFile.txt n'a pas ete trouve dans les ressources, contactez auteur@mail.example")
            Else
                ShowExceptionMsg(ex, "Impossible d'afficher le message d'aide, le fichier HelpFile.txt n'a pas ete trouve dans les ressources, contactez l'auteur")
            End If
        End Try
    End Sub

    Private Function ConvertByteArrayToString(ByVal byteArray As Byte()) As String
        ' Conversion des bytes() en String
        Return Encoding.UTF8.GetString(byteArray)
    End Function

    ''' <summary>
    ''' Prints the message and a contact line, then by default the exception type and its full text
    ''' with the stack trace. It sets 255, or 254 if writing fails.
    ''' </summary>
    Public Sub ShowExceptionMsg(ByVal pEx As Exception, Optional ByVal pMessage As String = "", Optional ByVal pShowException As Boolean = True)
        Try

            Console.WriteLine(pMessage)
            Console.WriteLine("Si le probleme persiste sans raison, contactez-moi a auteur@mail.example")
            Console.WriteLine("")

            If pShowException Then
                Console.WriteLine(pEx.GetType.FullName)
                Console.WriteLine(pEx.ToString)
            End If

            CodeReturn = 255
        Catch ex As Exception
            Console.WriteLine("Impossible d'afficher le message d'erreur à cause d'une autre erreur (contact : auteur@mail.example)")
            Console.WriteLine(ex.ToString)
            CodeReturn = 254
        End Try
    End Sub


End Module
