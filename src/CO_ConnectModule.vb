''' <summary>
''' Runs the CRNFreeze done action once, showing any exception in a message box.
''' </summary>
Module CO_ConnectModule
    Sub main()
        Try


            Dim CRNFreeze As New CRNFreeze

            CRNFreeze.BtnDone_Click(New Object, New EventArgs)


        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
End Module
