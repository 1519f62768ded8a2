' Adds to the main form class one class-level table of unsigned 32-bit event indexes.
#Region "Imports"
Imports System.IO.Ports
Imports System.Threading
Imports CodersLab.Windows.Controls
Imports System.Drawing
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Math
Imports System.Drawing.Imaging
Imports Ionic.Zip


#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "frmMain (Scoring) Declarations"


#End Region

#Region "Public Declarations"
    ''' <summary>
    ''' The upper bound 99 gives 100 elements (0 to 99), all starting at zero; because it is Shared,
    ''' every form instance shares this one array.
    ''' </summary>
    Public Shared EventIndexes(99) As UInt32

#End Region


End Class
