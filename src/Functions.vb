' Declares the Win32 entry points, constants and untyped fields this part of the Functions class
' needs for locale changes, message broadcasting and late-bound Office and XML work.
Option Strict Off

Imports System.Xml
Imports Microsoft.Office.Interop
Imports System.Math
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid.ExcelExport
Imports System.IO.File
Imports System.Data.SqlClient
Partial Public Class Functions

    ''' <summary>
    ''' The ANSI alias means lpLCData is marshalled as an ANSI string.
    ''' </summary>
    Private Declare Function SetLocaleInfo Lib "kernel32" Alias "SetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String) As Boolean
    Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    Private Declare Function GetSystemDefaultLCID Lib "kernel32" () As Integer

    ''' <summary>
    ''' Having no As clause makes this Object, so its members bind at run time.
    ''' </summary>
    Private Excel
    Private oDoc
    Dim cmn_nodlst As XmlNodeList
    Dim cmn_nod As XmlNode
    Private m_Primatives As Hashtable
    ''' <summary>
    ''' Win32 identifier for the short date format.
    ''' </summary>
    Private Const LOCALE_SSHORTDATE As Integer = 31
    Private Const WM_SETTINGCHANGE As Integer = &H1A
    Private Const HWND_BROADCAST As Long = &HFFFF&

End Class
