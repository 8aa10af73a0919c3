' Part of the frmRun Windows Forms form; it adds a public flag that callers can set or read to
' record whether processing succeeded.
Option Strict Off
Option Explicit On
Imports OSGeo.GDAL
Imports OSGeo.OGR
Imports System.Reflection     'AssemblyInfo
Imports System.Text.RegularExpressions   'Regular expressions
Imports System.Math           'math functions--like Pi
Namespace DormeRia
Partial Public Class frmRun
    Inherits System.Windows.Forms.Form
    Public processingSuccess As Boolean
End Class
End Namespace
