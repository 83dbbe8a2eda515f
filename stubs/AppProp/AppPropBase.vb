' Stand-in for the POS product's application-property component (AppProp<type><company>.clsInit), written for VATGenerator's calls only.
Imports System.IO

Public MustInherit Class AppPropBase
    Public pAPP_CompanyName As String = ""
    Public IsDealerShipProgram As Boolean
    Public DealerId As String
    Public DealerName As String
    Public ContactNumber As String
    Public ContactMailId As String
    Public Website As String
    Public HelpDocumentLink As String
    Public DealerShortName As String

    ' Reads AppProp.ini beside this DLL: lines CompanyName=... and DealerShip=0/1.
    Public Sub Class_Initialize()
        Dim iniPath As String = Path.Combine(Path.GetDirectoryName(GetType(AppPropBase).Assembly.Location), "AppProp.ini")
        If Not File.Exists(iniPath) Then Return
        For Each line As String In File.ReadAllLines(iniPath)
            Dim eq As Integer = line.IndexOf("="c)
            If eq < 0 Then Continue For
            Dim value As String = line.Substring(eq + 1).Trim()
            Select Case line.Substring(0, eq).Trim().ToUpperInvariant()
                Case "COMPANYNAME"
                    pAPP_CompanyName = value
                Case "DEALERSHIP"
                    IsDealerShipProgram = (value = "1")
            End Select
        Next
    End Sub

    Public Sub OverRideDealerContactInfo(ByVal dealerId As String, ByVal dealerName As String, ByVal contact As String, ByVal mailId As String, ByVal website As String, ByVal helpFolder As String, ByVal shortName As String)
        Me.DealerId = dealerId
        Me.DealerName = dealerName
        Me.ContactNumber = contact
        Me.ContactMailId = mailId
        Me.Website = website
        Me.HelpDocumentLink = helpFolder
        Me.DealerShortName = shortName
    End Sub
End Class
