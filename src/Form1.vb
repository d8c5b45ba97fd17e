''' <summary>
''' Does all its work in Load; with no command-line arguments nothing is deleted and the minimized
''' form stays open.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If My.Application.CommandLineArgs.Count > 0 Then

            Dim InstallFolder = My.Application.CommandLineArgs(0)
            Dim Product As String = If(My.Application.CommandLineArgs.Count > 1, My.Application.CommandLineArgs(1), "")
            Dim ProductFolder As String = ""

            Select Case Product
                Case "SSNETE"
                    ProductFolder = "Solutions Schedule for .NET (SSNETCE)"
                Case "SSNETS"
                    ProductFolder = "Solutions Schedule for .NET (SSNETS)"
                Case "SCNET"
                    ProductFolder = "Studio Controls for .NET"
            End Select

            ' The first failing delete skips the remaining ones, e.g. a locked file under
            ' Components leaves Help and Samples untouched; the error is swallowed.
            Try

                ' A missing or unknown product code deletes nothing.
                If ProductFolder = "" Then Exit Try
                DeleteDirectory(InstallFolder & "\" & ProductFolder & "\Components")
                DeleteDirectory(InstallFolder & "\" & ProductFolder & "\Help 1.0")
                DeleteDirectory(InstallFolder & "\" & ProductFolder & "\Help 2.0")
                DeleteDirectory(InstallFolder & "\" & ProductFolder & "\Samples")

            Catch ex As Exception
            End Try

            ' Closing the main form ends the application, since shutdown follows the main form. The
            ' close is queued until the message loop runs, as the form is still being shown in Load.
            Me.BeginInvoke(New Action(AddressOf Me.Close))

        End If

    End Sub

    ''' <summary>
    ''' Works depth-first: deletes files, recurses into subfolders, then removes the emptied folder.
    ''' A missing path is skipped.
    ''' </summary>
    Private Sub DeleteDirectory(ByVal path As String)

        If System.IO.Directory.Exists(path) Then

            For Each file As String In System.IO.Directory.GetFiles(path)
                ' The flags ToString gives combined names such as "ReadOnly, Archive", so Contains
                ' finds the flag. Setting Normal clears every attribute so File.Delete can remove
                ' the file.
                If System.IO.File.GetAttributes(file).ToString.Contains("ReadOnly") Then System.IO.File.SetAttributes(file, IO.FileAttributes.Normal)
                System.IO.File.Delete(file)
            Next

            For Each dir As String In System.IO.Directory.GetDirectories(path)
                DeleteDirectory(dir)
            Next

            ' This non-recursive Delete needs an empty folder, which the loops above ensure.
            System.IO.Directory.Delete(path)

        End If

    End Sub

End Class
