' Holds the application's shared state as public module-level fields: connection objects, product
' and database identifiers, shop details, return-period settings and feature flags. Any code in
' the program can read and change these fields. setProperties derives the date format and the
' numeric product code from PRODUCT_NAME, dbname and is_hq. Those three must be assigned before it
' is called.
Imports System
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Data
Imports System.Reflection
Module CoMMonVariable

    Public dteFormat As String
    Public Formaname As String
    Public StName As String
    Public StrState As String = ""
    Public uploadlimit As Integer = 100
    Public sDateSpliter As String = "'"
    Public apppath As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' This is evaluated once, when the module initialises, from the executable's folder. For
    ''' example, C:\App gives C:\App\Monthly_vat. Later changes to apppath do not update it.
    ''' </summary>
    Public sDefPath As String = apppath & "\" & "Monthly_vat"
    Public ResetOperation As Boolean
    Public iPurRetAdjDate As Integer = 0
    Public iHideReturn As Integer = 0
    Public iCenServ As Integer = 0
    Public iHideCancel As Integer = 1
    Public iPurRepGenOn As Integer = 0
    Public iSalWOCT As Integer = 0
    Public DateFormat_Before_Load As String
    Public AccountsDLL As Object
    Public cmdlinearg() As String
    Public alertsxmlstr As String
    Public SQLCONN As classConnection
    Public INSTANCE As String
    Public PRODUCT_NAME As String
    Public PRODUCTCODE As String
    Public dbname As String
    Public Pwd As String
    Public STR_MYAPP_PATH As String
    Public sState As String
    Public CustId As Integer
    Public StartTime As Date
    Public is_consolidated As Boolean
    Public is_hq As Boolean
    Public is_server As Boolean
    Public TAserverPath As String
    Public OrderNo As String
    Public Migration_sts As Boolean
    Public md5obj As MD5
    Public strname1 As String
    Public iglbCompCode As Integer
    Public DECompany As Integer
    Public strVATTIN As String
    Public strshopname As String
    Public strshopaddr1 As String
    Public strshopaddr2 As String
    Public strshopaddr3 As String
    Public strshoptel As String
    Public strshopPin As String
    Public strshopEmail As String
    Public strShopFAX As String
    Public sMonth As String
    Public TaxPeriod As String
    Public TypeofReturn As String
    Public sCarryFwd As String
    Public dtFrom As Date
    Public dtTo As Date
    Public ISExcelInsatlled As Boolean
    Public isOpenOfficeInstalled As Boolean
    Public DT_vat_value As DataTable
    Public TMPROW() As DataRow
    Public NTCONN As classConnection
    Public loginreqid As Integer
    Public loginauthtoken As String
    Public hqoutletid As Integer
    Public hqurl As String
    Public folderpath As String
    Public vatareacode As Integer
    Public groupcode As Integer
    Public vatareaname As String
    Public groupareaname As String
    Public basedbname As String
    Public is_hqdata As Boolean
    Public intervalsec As Long
    Public isBasedOnInvDateEnabled As String
    Public grnOrInvDate As String
    Public defExportType As String = "O"
    Public dtvatarea As New DataTable
    ''' <summary>
    ''' These are the opening and closing markers for wrapping text in an XML CDATA section.
    ''' </summary>
    Public CDATASTART As String = "<![CDATA["
    Public CDATAEND As String = "]]>"
    ''' <summary>
    ''' Product names are matched case-insensitively through ToUpper. A name that matches no branch
    ''' leaves dteFormat and PRODUCTCODE unchanged, unless is_hq is set.
    ''' </summary>
    Public Sub setProperties()

        ' Any exception is caught and discarded. Fields assigned before the failing statement keep
        ' their new values. A null PRODUCT_NAME makes ToUpper throw, so nothing is set.
        Try
            If PRODUCT_NAME.ToUpper = "RPOS7" Then
                dteFormat = "yyyy-MM-dd"
                ' PRODUCTCODE is a String, so this stores "5".
                PRODUCTCODE = 5
            ElseIf PRODUCT_NAME.ToUpper = "RPOS6" Then
                dteFormat = "yyyy-MM-dd"
                PRODUCTCODE = 3
            ElseIf PRODUCT_NAME.ToUpper = "DE" Then
                dteFormat = "yyyy-MM-dd"
                PRODUCTCODE = 1
                ' This takes the eighth character of dbname and converts it to Integer, so
                ' "abcdefg2xyz" gives 2. A non-digit character throws and ends the method through
                ' the catch.
                DECompany = Mid(dbname, 8, 1)
            ElseIf PRODUCT_NAME.ToUpper = "TRAC" Then
                dteFormat = "yyyy-MM-dd"
                PRODUCTCODE = 6
                ' TRAC keeps code 6, but PRODUCT_NAME is rewritten from the lowercased dbname
                ' prefix. An unmatched prefix becomes DE.
                If dbname.ToLower.StartsWith("rpostracdb") Or dbname.ToLower.StartsWith("fnb_accounts_db") Then
                    PRODUCT_NAME = "RPOS6"
                ElseIf dbname.ToLower.StartsWith("rpos7tracdb") Or dbname.ToLower.StartsWith("retail_accounts_db") Then
                    PRODUCT_NAME = "RPOS7"
                Else
                    PRODUCT_NAME = "DE"
                End If
            End If
            ' This runs after the product branches, so headquarters mode forces code 7 for every
            ' product.
            If is_hq Then
                PRODUCTCODE = 7
                dteFormat = "yyyy-MM-dd"
            End If
        Catch ex As Exception

        End Try
    End Sub


End Module
