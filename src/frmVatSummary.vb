Public Class frmVatSummary
    Dim obj As New Functions

    '************ VAT SUMMARY *********************

    Private Sub frmVatSummary_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Load errors are only logged, so a missing page gives an empty browser without a
            ' message.
            WebBrowser1.Navigate(apppath + "\VatSummary.html")
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmVatSummary", "frmVatSummary_Load", False, "")
        End Try
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Dispose releases the form, so this instance cannot be shown again. Closing first ends the
        ' modal loop, so the owner is enabled again (Mono leaves it disabled when a dialog is only disposed).
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click
        ' Printing and preview use the page already loaded in the browser. Mono's browser has
        ' neither dialog and throws, which is logged like a failed load.
        Try
            Me.WebBrowser1.ShowPrintDialog()
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmVatSummary", "cmdPrint_Click", False, "")
        End Try
    End Sub

    Private Sub cmdprintpreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdprintpreview.Click
        Try
            Me.WebBrowser1.ShowPrintPreviewDialog()
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmVatSummary", "cmdprintpreview_Click", False, "")
        End Try
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint

    End Sub
End Class
