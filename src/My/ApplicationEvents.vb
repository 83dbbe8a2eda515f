Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The POS product starts the program for one company:
        ''' VATGenerator.exe product server database password companyid [HQ] [CONSOLIDATED]
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            If Not ReadCommandLine(e.CommandLine.ToArray) Then
                MsgBox("Usage: VATGenerator.exe <product> <server> <database> <password> <company id> [HQ] [CONSOLIDATED]", MsgBoxStyle.Exclamation)
                e.Cancel = True
                Return
            End If
            setProperties()
            InitApplicationPrep(PRODUCT_NAME)
        End Sub

        ''' <summary>
        ''' Sets the globals from the command line; False when it has too few arguments.
        ''' </summary>
        Friend Shared Function ReadCommandLine(ByVal args() As String) As Boolean
            If args.Length < 5 Then Return False
            cmdlinearg = args
            PRODUCT_NAME = args(0)
            INSTANCE = args(1)
            dbname = args(2)
            basedbname = dbname
            Pwd = args(3)
            iglbCompCode = args(4)
            Dim flags = args.Skip(5).Select(Function(s) s.ToUpper).ToArray
            is_hq = flags.Contains("HQ")
            is_consolidated = flags.Contains("CONSOLIDATED")
            Return True
        End Function
    End Class

End Namespace
