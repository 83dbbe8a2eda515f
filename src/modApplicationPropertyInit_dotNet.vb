' Creates a late-bound application property object for a product and, for dealership builds,
' passes it dealer contact details read from INI files. InitApplicationPrep maps a product code to
' a type name and builds a COM ProgID from "AppProp", that type and the company name in this
' assembly's version info. It creates and initializes the object in the shared objAP, then calls
' OverRideDealerinfo when the object reports a dealership program. OverRideDealerinfo finds
' auth.cfg through a per-product path stored under the current user's Software key for the company
' and passes seven DEALER values to objAP, so InitApplicationPrep must run first. Every INI read
' goes through readIniValue, a wrapper over the Win32 GetPrivateProfileString.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.Registry
Module modApplicationPropertyInit_dotNet
#Region "Module level - Private Section"

    ''' <summary>
    ''' Auto lets the runtime pick the ANSI or Unicode export; the call fills the StringBuilder with
    ''' at most nSize characters and uses lpDefault when the file, section or key is absent.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, _
              ByVal lpKeyName As String, _
              ByVal lpDefault As String, _
              ByVal lpReturnedString As System.Text.StringBuilder, _
              ByVal nSize As Integer, _
              ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Drops the last five characters of the base directory, so a base of C:\App\bin\ yields
    ''' C:\App; localdata.ini and the blank-product auth.cfg are read from there.
    ''' </summary>
    Private prodpath As String = System.AppDomain.CurrentDomain.BaseDirectory.Substring(0, System.AppDomain.CurrentDomain.BaseDirectory.Length() - 5)
   
#End Region

#Region "Module level - Public section"

    ''' <summary>
    ''' Declared as Object, so every member call on it is resolved at run time;
    ''' DestroyApplicationPrep sets it back to Nothing.
    ''' </summary>
    Public objAP As Object
    ''' <summary>
    ''' Each registry branch of OverRideDealerinfo reuses this key, and it is closed there once the
    ''' path is read.
    ''' </summary>
    Private regKey As Microsoft.Win32.RegistryKey

#End Region
    Public Sub InitApplicationPrep(ByVal propProdName As Object)
        Dim vdrname As String = Trim(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).CompanyName)

        Dim pName As String
        Dim pTypeName As String = ""
        pName = ""
        ' Matching uses the upper-cased code, so "rpos6.5" maps to type FNB and name RPOS6; an
        ' unlisted code leaves both names empty, and the ProgID is then just "AppProp", the
        ' company name and ".clsInit".
        Select Case propProdName.ToString.ToUpper

            Case "RPOS7"

                pTypeName = "Retail"
                pName = "RPOS7"
            Case "RPOS6", "RPOS6.5", "RPOS"
                pTypeName = "FNB"
                pName = "RPOS6"
            Case "DE", "DE6"
                pTypeName = "Dist"

                pName = "DE"
            Case "NT"
                pTypeName = "NT"
                pName = "NT"
        End Select

        objAP = CreateObject("AppProp" & pTypeName & vdrname & ".clsInit")
        ' Class_Initialize is called explicitly on the new object before its dealership flag is
        ' read.
        objAP.Class_Initialize()
        If objAP.IsDealerShipProgram Then
            OverRideDealerinfo(pName)
        End If
    End Sub
    ''' <summary>
    ''' Name     :     DestroyApplicationPrep
    ''' Purpose  :     To Destroy the Application Property object
    ''' </summary>
    Public Sub DestroyApplicationPrep()
        objAP = Nothing
    End Sub
    ''' <summary>
    ''' Name     :     GetPrdName_AppProperty
    ''' Purpose  :     To get the product name from localdata.ini
    ''' </summary>
    Public Function GetPrdName_AppProperty() As String
        Return readIniValue(prodpath & "\localdata.ini", "LOCAL", "ProductName")
    End Function


    Private Function readIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim myLength As Int32
        Dim defaultValue As String = ""

        ' Padding to 255 spaces makes the capacity at least 255; that capacity is the size limit
        ' passed to the API, and the text is then cut to it and trimmed, so a missing key returns
        ' the empty default.
        sb.Append(Space(255))
        myLength = sb.Capacity
        If key.ToUpper = "PASSWORD" Then ' PASSWORD key will give null value in windows 7/vista. 
            key = "pwassword"
        End If
        GetPrivateProfileString(section, key, defaultValue, sb, myLength, iniPath)
        Return Trim(Microsoft.VisualBasic.Left(sb.ToString, myLength))

    End Function
    Public Sub OverRideDealerinfo(ByVal pname As String)
        Dim contact As String
        Dim mailid As String
        Dim dealerid As String
        Dim ifile As String = ""
        Dim dealername As String
        Dim helpfolder As String
        Dim DealerShortName As String
        Dim website As String
        Dim vdrname As String = Trim(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).CompanyName)

        ' A blank product name uses auth.cfg under prodpath; each named product reads its folder
        ' from a registry value under the company key, opened for writing.
        If pname = "" Then
            ifile = prodpath & "\auth.cfg"
        ElseIf pname = "RPOS7" Then

            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & vdrname, True)
            If Not regKey Is Nothing Then
                ifile = regKey.GetValue("RPOS7PATH") & "\auth.cfg"
            End If
        ElseIf pname = "RPOS6" Then

            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & vdrname, True)
            If Not regKey Is Nothing Then
                ifile = regKey.GetValue("RPOSPATH") & "\auth.cfg"
            End If

        ElseIf pname = "NT" Then

            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & vdrname, True)
            If Not regKey Is Nothing Then
                ifile = regKey.GetValue("NTPATH") & "\auth.cfg"
            End If
        ElseIf pname = "DE" Then

            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & vdrname, True)
            If Not regKey Is Nothing Then
                ifile = regKey.GetValue("DEPATH") & "\auth.cfg"
            End If

        End If
        ' With no company key or an unlisted product name, ifile stays empty and the File.Exists
        ' check below skips the override.
        If regKey IsNot Nothing Then regKey.Close()

        ' Missing DEALER keys read as empty strings, and all seven values go by position to objAP,
        ' which must already have been created.
        If System.IO.File.Exists(ifile) Then
            dealerid = readIniValue(ifile, "DEALER", "DealerId")
            dealername = readIniValue(ifile, "DEALER", "DealerName")
            contact = readIniValue(ifile, "DEALER", "ContactNumber")
            mailid = readIniValue(ifile, "DEALER", "ContactMailId")
            website = readIniValue(ifile, "DEALER", "Website")
            helpfolder = readIniValue(ifile, "DEALER", "HelpDocumentLink")
            DealerShortName = readIniValue(ifile, "DEALER", "ShortName")
            objAP.OverRideDealerContactInfo(dealerid, dealername, contact, mailid, website, helpfolder, DealerShortName)
        End If
    End Sub

End Module
