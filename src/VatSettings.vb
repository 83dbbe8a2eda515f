Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.Misc
Imports Microsoft.Office.Interop

Public Class VatSettings

    ''' <summary>
    ''' Rebuilt from scratch by every LoadState call, so it only ever holds the files of the most
    ''' recently selected state.
    ''' </summary>
    Dim DtForm As DataTable = New DataTable
    ''' <summary>
    ''' Shared row variable reused for each file LoadState adds; it holds no state between calls.
    ''' </summary>
    Dim Dtrw As DataRow
    Dim DTloadrs As DataTable
    ''' <summary>
    ''' Load runs before Activated, so this is where the button is first re-enabled once both combos
    ''' hold text; nothing here disables it again.
    ''' </summary>
    Private Sub VatSettings_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If (cmbcountry.Text <> "") And (Cmbstate.Text <> "") Then
            cmdset.Enabled = True
        End If

    End Sub

    Private Sub VatSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            LoadCountry()
            cmbcountry.Enabled = True
            Cmbstate.Enabled = True
            ' Filling the combos in LoadCountry can fire the change handlers that enable the
            ' button, so it is disabled after that call and left to Activated to re-enable.
            cmdset.Enabled = False
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "VAtSettings", "VatSettings_Load", False, "")
        End Try
    End Sub

    Private Sub Cmbstate_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmbstate.SelectedIndexChanged
        ' The file table is rebuilt before the button check, so it always matches the newly
        ' selected state.
        LoadState()
        If (cmbcountry.Text <> "") And (Cmbstate.Text <> "") Then
            cmdset.Enabled = True
        End If
    End Sub

    Private Sub cmdset_Click(sender As Object, e As EventArgs) Handles cmdset.Click
        Dim xmlNode As Xml.XmlNode
        Dim xmlNodeList As Xml.XmlNodeList
        Dim XMLDoc As New Xml.XmlDocument
        Try
            ' A locked state list means the choice was already saved: the list is rebuilt for the
            ' current country and unlocked instead of saving again. Either way, control continues
            ' to the frmMain refresh and the form closes.
            If Cmbstate.Enabled = False Then
                If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then
                    XMLDoc.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")
                    xmlNodeList = XMLDoc.SelectNodes("CONFIG/VAT")
                    Cmbstate.Items.Clear()
                    For Each xmlNode In xmlNodeList.Item(0).ChildNodes
                        If Trim(UCase(cmbcountry.Text)) = Trim(UCase(xmlNode.ChildNodes.Item(0).InnerText)) Then
                            Cmbstate.Items.Add(xmlNode.ChildNodes.Item(1).InnerText)
                        End If
                    Next
                    If Cmbstate.Items.Count <> 0 Then Cmbstate.SelectedIndex = 0
                    Cmbstate.Enabled = True
                End If
            Else
                ' Every row is deleted first so the table holds exactly one country/state pair,
                ' which LoadCountry reads back with single-value queries.
                SQLCONN.ExecuteQry("delete from vat_forms ", True, Nothing, 30000)
                ' Single quotes are doubled before being placed in the SQL text, so a name such as
                ' A'B is stored as the literal A''B inside the quotes.
                SQLCONN.ExecuteQry("insert into vat_forms( VF_FORM_NAME,VF_COUNTRY) values('" & Replace(Cmbstate.Text, "'", "''") & "','" & Replace(cmbcountry.Text, "'", "''") & "') ", True, Nothing, 30000)
                ' This is not the local sState declared in LoadCountry; it is the value that both
                ' lblcountry handlers later write back as the form name.
                sState = Cmbstate.Text
                cmbcountry.Enabled = False
                Cmbstate.Enabled = False
            End If
            frmMain.LoadState()
            ' After Dispose this instance cannot be shown again. Closing first ends the modal loop, so
            ' the owner is enabled again (Mono leaves it disabled when a dialog is only disposed).
            Me.Close()
            Me.Dispose()
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "VatSettings", "cmdset_Click", False, "")
        End Try
    End Sub

    Public Sub LoadState()
        Dim i As Integer
        DtForm = New DataTable
        Try
            DtForm.Columns.Add("Select")
            DtForm.Columns.Add("FormName")
            DtForm.Columns.Add("Type")

            ' The folder name is the state text itself, e.g. state X reads <app folder>\Forms\X. A
            ' missing folder makes GetFiles throw, which is logged and leaves DtForm with its
            ' columns but no rows.
            Dim dir As New IO.DirectoryInfo(My.Application.Info.DirectoryPath & "\Forms\" & Cmbstate.Text)
            Dim Filess() As IO.FileInfo = dir.GetFiles("*.xls")
            Dim file As IO.FileInfo
            For Each file In Filess
                i += 1
                Dtrw = DtForm.NewRow
                Dtrw.Item(1) = file.Name
                ' InStr gives 0 when the text is absent and matches anywhere in the name. ANNEX_
                ' is tested first, so EF_ANNEX_1.xls is an annexure, and REF_1.xls counts as an
                ' e-filing format because it contains EF_.
                If InStr(file.Name, "ANNEX_") <> 0 Then
                    Dtrw.Item(2) = "Vat Forms Annextures"
                ElseIf InStr(file.Name, "EF_") <> 0 Then
                    Dtrw.Item(2) = "E filling formats"
                Else
                    Dtrw.Item(2) = "Vat Forms"
                End If
                ' Columns added by name only are string columns, so the select flag is stored as
                ' the text False.
                Dtrw.Item(0) = "False"
                DtForm.Rows.Add(Dtrw)
            Next
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "VatSettings", "LoadState", False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Toggles country editing: a locked combo is refilled from COUNTRY_MASTER and unlocked, while
    ''' an unlocked one saves and is locked.
    ''' </summary>
    Private Sub lblcountry_Click_1(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim xmlNode As Xml.XmlNode
        Dim xmlNodeList As Xml.XmlNodeList
        Dim XMLDoc As New Xml.XmlDocument
        Try

            If cmbcountry.Enabled = False Then

                If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then
                    XMLDoc.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")
                    xmlNodeList = XMLDoc.SelectNodes("CONFIG/COUNTRY_MASTER")
                    cmbcountry.Items.Clear()
                    For Each xmlNode In xmlNodeList.Item(0).ChildNodes
                        cmbcountry.Items.Add(xmlNode.ChildNodes.Item(0).InnerText)
                    Next
                    If cmbcountry.Items.Count <> 0 Then cmbcountry.SelectedIndex = 0
                    cmbcountry.Enabled = True
                End If
            Else
                SQLCONN.ExecuteQry("delete from vat_forms ", True, Nothing, 30000)
                ' The form name comes from the shared sState rather than Cmbstate.Text, so the
                ' saved state is the last one stored by cmdset_Click, not the one currently shown.
                SQLCONN.ExecuteQry("insert into vat_forms( VF_FORM_NAME,VF_COUNTRY) values('" & Replace(sState, "'", "''") & "','" & Replace(cmbcountry.Text, "'", "''") & "') ", True, Nothing, 30000)
                cmbcountry.Enabled = False
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "VatSettings", "lblcountry_Click_1", False, "")
        End Try
    End Sub

    Private Sub lblState_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Same lock/unlock toggle as the set button, but it saves the state shown in the combo and
    ''' does not close the form.
    ''' </summary>
    Private Sub lblState_Click_1(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim xmlNode As Xml.XmlNode
        Dim xmlNodeList As Xml.XmlNodeList
        Dim XMLDoc As New Xml.XmlDocument
        Try
            If Cmbstate.Enabled = False Then
                If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then
                    XMLDoc.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")
                    xmlNodeList = XMLDoc.SelectNodes("CONFIG/VAT")
                    Cmbstate.Items.Clear()
                    For Each xmlNode In xmlNodeList.Item(0).ChildNodes
                        If Trim(UCase(cmbcountry.Text)) = Trim(UCase(xmlNode.ChildNodes.Item(0).InnerText)) Then
                            Cmbstate.Items.Add(xmlNode.ChildNodes.Item(1).InnerText)
                        End If
                    Next
                    If Cmbstate.Items.Count <> 0 Then Cmbstate.SelectedIndex = 0
                    Cmbstate.Enabled = True
                End If
            Else
                SQLCONN.ExecuteQry("delete from vat_forms ", True, Nothing, 30000)
                SQLCONN.ExecuteQry("insert into vat_forms( VF_FORM_NAME,VF_COUNTRY) values('" & Replace(Cmbstate.Text, "'", "''") & "','" & Replace(cmbcountry.Text, "'", "''") & "') ", True, Nothing, 30000)
                cmbcountry.Enabled = False
                Cmbstate.Enabled = False
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "VatSettings", "lblState_Click_1", False, "")
        End Try

    End Sub
    ''' <summary>
    ''' Loads the country and state lists from the XML file and selects the saved ones
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadCountry()
        'Loading The Form & Country name From the XML File
        Dim xmlNode As Xml.XmlNode
        Dim xmlNodeList As Xml.XmlNodeList
        Dim XMLDoc As New Xml.XmlDocument
        Dim sState As String
        Dim Scntry As String
        Try
            ' This local sState hides the shared variable of the same name, so loading never
            ' changes what the lblcountry handlers save.
            sState = SQLCONN.GetValueFromTbl("select VF_FORM_NAME from vat_forms", True, Nothing, 30)
            ' isnull turns a NULL country into an empty string, so the country combo is then given
            ' empty text.
            Scntry = SQLCONN.GetValueFromTbl("SELECT isnull(VF_COUNTRY,'') FROM vat_forms", True, Nothing, 30)
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then
                XMLDoc.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")
                xmlNodeList = XMLDoc.SelectNodes("CONFIG/COUNTRY_MASTER")
                cmbcountry.Items.Clear()
                ' Each COUNTRY_MASTER child contributes its first child's text as a country name;
                ' a missing COUNTRY_MASTER node makes Item(0) Nothing, and the resulting exception
                ' is logged.
                For Each xmlNode In xmlNodeList.Item(0).ChildNodes
                    cmbcountry.Items.Add(xmlNode.ChildNodes.Item(0).InnerText)
                Next
                If cmbcountry.Items.Count <> 0 Then cmbcountry.SelectedIndex = 0
                cmbcountry.Enabled = True
            End If
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then
                XMLDoc.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")
                xmlNodeList = XMLDoc.SelectNodes("CONFIG/VAT")
                Cmbstate.Items.Clear()
                For Each xmlNode In xmlNodeList.Item(0).ChildNodes
                    ' Trimmed, upper-cased comparison, so a VAT entry for "abc " matches the
                    ' selected country ABC; the entry's second child is the state name.
                    If Trim(UCase(cmbcountry.Text)) = Trim(UCase(xmlNode.ChildNodes.Item(0).InnerText)) Then
                        Cmbstate.Items.Add(xmlNode.ChildNodes.Item(1).InnerText)
                    End If
                Next
                ' The first state is selected only as a default; the saved state applied below
                ' replaces it.
                If Cmbstate.Items.Count <> 0 Then Cmbstate.SelectedIndex = 0
                Cmbstate.Enabled = True
            End If
            ' The country goes first: its change handler rebuilds the states and selects the first.
            cmbcountry.Text = Scntry
            ' Applied after the country so that the country handler's Clear of the state list
            ' cannot wipe the saved state.
            Cmbstate.Text = sState
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "VatSettings", "LoadCountry", False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Same country toggle as lblcountry_Click_1, differing only in the method name written to the
    ''' error log.
    ''' </summary>
    Private Sub lblcountry_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim xmlNode As Xml.XmlNode
        Dim xmlNodeList As Xml.XmlNodeList
        Dim XMLDoc As New Xml.XmlDocument
        Try

            If cmbcountry.Enabled = False Then

                If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then
                    XMLDoc.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")
                    xmlNodeList = XMLDoc.SelectNodes("CONFIG/COUNTRY_MASTER")
                    cmbcountry.Items.Clear()
                    For Each xmlNode In xmlNodeList.Item(0).ChildNodes
                        cmbcountry.Items.Add(xmlNode.ChildNodes.Item(0).InnerText)
                    Next
                    If cmbcountry.Items.Count <> 0 Then cmbcountry.SelectedIndex = 0
                    cmbcountry.Enabled = True
                End If
            Else

                SQLCONN.ExecuteQry("delete from vat_forms ", True, Nothing, 30000)
                SQLCONN.ExecuteQry("insert into vat_forms( VF_FORM_NAME,VF_COUNTRY) values('" & Replace(sState, "'", "''") & "','" & Replace(cmbcountry.Text, "'", "''") & "') ", True, Nothing, 30000)
                cmbcountry.Enabled = False
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "VatSettings", "lblcountry_Click", False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the state list for the new country; selecting index 0 then fires the state handler,
    ''' which reloads the file table and may enable the set button.
    ''' </summary>
    Private Sub cmbcountry_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbcountry.SelectedIndexChanged
        Dim xmlNode As Xml.XmlNode
        Dim xmlNodeList As Xml.XmlNodeList
        Dim XMLDoc As New Xml.XmlDocument
        Try
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then

                XMLDoc.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")
                xmlNodeList = XMLDoc.SelectNodes("CONFIG/VAT")
                ' Cleared before filling, so a country with no VAT entries leaves the state list
                ' empty but still enabled.
                Cmbstate.Items.Clear()

                For Each xmlNode In xmlNodeList.Item(0).ChildNodes

                    If Trim(UCase(cmbcountry.Text)) = Trim(UCase(xmlNode.ChildNodes.Item(0).InnerText)) Then
                        Cmbstate.Items.Add(xmlNode.ChildNodes.Item(1).InnerText)
                    End If
                Next
                If Cmbstate.Items.Count <> 0 Then Cmbstate.SelectedIndex = 0
                Cmbstate.Enabled = True
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "VatSettings", "cmbcountry_SelectedIndexChanged", False, "")
        End Try
    End Sub

    Private Sub optOpeno_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
