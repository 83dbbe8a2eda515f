' Stand-in for OpenOffice Calc automation (com.sun.star.ServiceManager, late-bound), written for VATGenerator's calls only.
' Documents are opened, changed and stored through the Excel stand-in's NPOI workbook code.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports NPOI.SS.Util

Namespace com.sun.star

    <ComVisible(True), ProgId("com.sun.star.ServiceManager")>
    Public Class ServiceManager
        Public Function CreateInstance(ByVal name As String) As Object
            If name = "com.sun.star.frame.Desktop" Then Return New Desktop
            Throw New COMException("Service not supported: " & name)
        End Function
    End Class

    Public Class Desktop
        ''' <summary>Opens a file:/// URL as the program builds it (ConvertToUrl: "/" for "\", "|" for
        ''' ":", "%20" for spaces); target, flags and properties do not matter here.</summary>
        Public Function loadComponentFromURL(ByVal url As String, ByVal target As String, ByVal flags As Integer, ByVal args As Object) As SpreadsheetDocument
            Dim file = url
            If file.StartsWith("file:///", StringComparison.OrdinalIgnoreCase) Then file = file.Substring(8)
            file = Uri.UnescapeDataString(file).Replace("|", ":")
            If Path.DirectorySeparatorChar = "/"c AndAlso Not file.StartsWith("/") Then file = "/" & file
            Return New SpreadsheetDocument(Workbook.Load(file))
        End Function
    End Class

    Public Class SpreadsheetDocument
        Private _book As Workbook

        Friend Sub New(ByVal book As Workbook)
            _book = book
        End Sub

        Public Function getCurrentController() As Frame
            Return New Frame
        End Function

        Public Function getSheets() As Spreadsheets
            Return New Spreadsheets(_book)
        End Function

        Public Sub store()
            _book.Save()
        End Sub

        Public Sub Close(ByVal deliverOwnership As Boolean)
            _book.Close()
        End Sub
    End Class

    ''' <summary>Controller, frame and container window in one: nothing is shown here.</summary>
    Public Class Frame
        Public Function getFrame() As Frame
            Return Me
        End Function

        Public Function getContainerWindow() As Frame
            Return Me
        End Function

        Public Sub setVisible(ByVal visible As Boolean)
        End Sub
    End Class

    Public Class Spreadsheets
        Private ReadOnly _book As Workbook

        Friend Sub New(ByVal book As Workbook)
            _book = book
        End Sub

        Public Function getByName(ByVal name As String) As Spreadsheet
            Return New Spreadsheet(_book.Sheet(name))
        End Function
    End Class

    Public Class Spreadsheet
        Private ReadOnly _ws As Worksheet

        Friend Sub New(ByVal ws As Worksheet)
            _ws = ws
        End Sub

        ''' <summary>A cell by its address ("B9"); the program names single cells only.</summary>
        Public Function getCellRangeByName(ByVal name As String) As Cell
            Return New Cell(_ws, CellRangeAddress.ValueOf(name.Replace("$", "")))
        End Function

        Public ReadOnly Property Rows As TableRows
            Get
                Return New TableRows(_ws)
            End Get
        End Property
    End Class

    Public Class Cell
        Private ReadOnly _ws As Worksheet
        Private ReadOnly _at As CellRangeAddress

        Friend Sub New(ByVal ws As Worksheet, ByVal at As CellRangeAddress)
            _ws = ws
            _at = at
        End Sub

        ''' <summary>A number; text such as "12.5" is converted, as the UNO bridge does for a double argument.</summary>
        Public Sub setValue(ByVal value As Object)
            _ws.SetValue(_at.FirstRow, _at.FirstColumn, CDbl(value))
        End Sub

        ''' <summary>Text, kept as text even when it reads as a number (unlike Excel's Range.Value).</summary>
        Public Sub setString(ByVal text As Object)
            _ws.SetValue(_at.FirstRow, _at.FirstColumn, CStr(text))
        End Sub
    End Class

    Public Class TableRows
        Private ReadOnly _ws As Worksheet

        Friend Sub New(ByVal ws As Worksheet)
            _ws = ws
        End Sub

        ''' <summary>Inserts count rows at 0-based row index.</summary>
        Public Sub insertByIndex(ByVal index As Integer, ByVal count As Integer)
            _ws.InsertRows(index, count)
        End Sub
    End Class

End Namespace
