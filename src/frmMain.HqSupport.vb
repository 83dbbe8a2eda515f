' Helpers for the form's HQ tab: extracting a zip archive into a freshly emptied folder, keeping
' the HQ date pickers in step with the main ones, loading a download interval from the XML config,
' and a one-shot timer that sets exitFlag. The nested classes only hold user, group and VAT-area
' field values.
Imports Infragistics.Win.UltraWinGrid
Imports Newtonsoft.Json
Imports Infragistics.Win
Imports System.Xml
Imports System.IO
Imports Ionic.Zip
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "declarations"
#End Region

#Region "functions"

#Region "Unzip"
    ''' <summary>
    ''' Any existing extraction folder is deleted with all its contents first, so leftover files
    ''' never mix with the new ones. Any failure is logged and returns False.
    ''' </summary>
    Private Function unzip(ByVal filepath As String, ByVal extractionpath As String) As Boolean
        Try
            ' specify what is to be unzipped
            Using zip As ZipFile = ZipFile.Read(filepath)
                ' here, decide if/how you want to overwrite
                ' any existing files in the extraction directory

                If FileIO.FileSystem.DirectoryExists(extractionpath) Then FileIO.FileSystem.DeleteDirectory(extractionpath, FileIO.DeleteDirectoryOption.DeleteAllContents)

                zip.ExtractAll(Path.GetFullPath(extractionpath))
            End Using
            Return True
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "unzip", False, "")
            Return False
        End Try
    End Function

#Region "from date and to date restriction"
    Private Sub dtphqfrom_ValueChanged(sender As Object, e As EventArgs) Handles dtphqfrom.ValueChanged
        ' Raising the end picker's minimum keeps the HQ range from ending before it starts.
        dtphqto.MinDate = dtphqfrom.Value
        dtpFrom.Value = dtphqfrom.Value
    End Sub
    Private Sub dtphqto_ValueChanged(sender As Object, e As EventArgs) Handles dtphqto.ValueChanged
        dtpTo.Value = dtphqto.Value
    End Sub
#End Region

#Region "for gettting settings data from xml"
    ''' <summary>
    ''' Takes the first DOWNLOAD_INTERVAL node under CONFIG. If the file is missing, or the node is
    ''' absent or not numeric, errors are swallowed and intervalsec keeps its previous value.
    ''' </summary>
    Private Function getinterval()
        Dim xmlDoc As New XmlDocument()
        Dim xmlnodelist As XmlNodeList
        Try
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath + "\" & "VAT_Config.XML") = True Then
                xmlDoc.Load(My.Application.Info.DirectoryPath + "\" & "VAT_Config.XML")
                xmlnodelist = xmlDoc.SelectNodes("CONFIG/" & "DOWNLOAD_INTERVAL")
                intervalsec = CLng(xmlnodelist.Item(0).InnerText)
            End If
        Catch ex As Exception
        End Try
    End Function

    Private Sub TimerEventProcessor(ByVal myObject As Object, ByVal myEventArgs As EventArgs) Handles Timer1.Tick
        ' Stopping first makes each Start produce a single tick that sets exitFlag.
        Timer1.Stop()
        exitFlag = True


    End Sub
#End Region

#End Region

#End Region

#Region "Classes"
    Private Class user_details
        Public USERNAME As String
        Public PASSWORD As String
        Public OUTLETID As Integer
    End Class

    Private Class group_details
        Public vatareaname As String
        Public vatareacode As Integer
        Public groupname As String
        Public groupcode As Integer
    End Class


    Private Class vatarea_details
        Public AUTHTOKEN As String
        Public REQUESTID As Integer
        Public FROMDATE As String
        Public TODATE As String
        Public VATAREACODE As Integer
        Public GROUPCODE As Integer
    End Class
#End Region


End Class
