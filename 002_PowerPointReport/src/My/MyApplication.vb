' Handles application startup by copying the command-line arguments into a string collection and
' checking their shape. Only the form "-report <template> <data> <output>" leads to work: both
' input paths must exist, or an error box names the missing one and startup returns. The three
' paths then go to PPTReport.CreateFile. Other argument shapes return without acting, and the
' shutdown handler is empty.
Namespace My
    
Partial Friend Class MyApplication

    Private Sub MyApplication_Startup(ByVal sender As System.Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        'usage: -report <template file> <report data file> <output file>

        Dim myCollection As New Specialized.StringCollection

        Dim i, imax As Integer
        ' CommandLine holds only the arguments, not the program path, so a valid call such as
        ' "-report t.pot d.cnt out.ppt" gives a count of 4.
        imax = e.CommandLine.Count
        For i = 0 To imax - 1 Step 1
            myCollection.Add(e.CommandLine.Item(i))
        Next

        If (imax = 4) Then

            If (myCollection.Item(0) = "-report") Then

                If Not System.IO.File.Exists(myCollection.Item(1)) Then
                    System.Windows.Forms.MessageBox.Show("Tempelate File not Found : " & Chr(13) & myCollection.Item(1), "Error")
                    Exit Sub
                End If

                If Not System.IO.File.Exists(myCollection.Item(2)) Then
                    System.Windows.Forms.MessageBox.Show("CNT File not Found : " & Chr(13) & myCollection.Item(2), "Error")
                    Exit Sub
                End If

                'open report file
                Dim myPPTReport As New PowerPointReport.PPTReport()
                ' Only the two input files are checked beforehand; the output path is passed on as
                ' given.
                myPPTReport.CreateFile(myCollection.Item(1), myCollection.Item(2), myCollection.Item(3))

                Exit Sub

            End If

        End If

        ' Wrong parameter format - start the main form, for the user
        Exit Sub

    End Sub

    Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown

    End Sub

End Class

End Namespace
