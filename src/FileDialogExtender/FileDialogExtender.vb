' Switches the item view of an open file dialog while the host form forwards its window messages
' to WndProc. When the extender is enabled and message 289 arrives, the message's lParam is taken
' as the dialog's handle. The code finds that dialog's child window of class SHELLDLL_DefView and
' sends it a WM_COMMAND that carries the chosen view value. The last handled dialog handle is
' stored, so each dialog gets the command once.
Namespace FileDialogExtender
Public Class FileDialogExtender
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal Hdc As UInt32, ByVal Msg_Const As UInt32, ByVal wParam As UInt32, ByVal lParam As UInt32) As UInt32 'Send command message to Filedialog viewbutton
    Private Declare Function FindWindowEx Lib "user32.dll" Alias "FindWindowExA" (ByVal hwndParent As UInt32, ByVal hwndChildAfter As UInt32, ByVal lpszClass As String, ByVal lpszWindow As String) As UInt32   'Get internal Filedialoghandles

    Public Enum DialogViewTypes As Integer   'Enumeration of all dialogviews
        Icons = 28713
        List = 28715
        Details = 28716
        Thumbnails = 28717
        Tiles = 28718
    End Enum

    Private Const WM_COMMAND As Integer = &H111   'Command message  - changes in topmost dialogview and resend sizemessage

    ''' <summary>
    ''' Starts at 0, so the first nonzero dialog handle always differs from it and triggers a view
    ''' switch.
    ''' </summary>
    Private _LastDialogHandle As Integer = 0    'holds the lastdialoghandle 
    Private _ViewType As DialogViewTypes        'the viewtype
    Private _Enabled As Boolean                 'is extender enabled

    Public Sub New()
        Me.New(DialogViewTypes.List, False)
    End Sub

    Public Sub New(ByVal viewType As DialogViewTypes)
        Me.New(viewType, False)
    End Sub

    ''' <summary>
    ''' The other constructors delegate here, with List view and disabled as the defaults, so
    ''' Enabled must be set to True before anything is sent.
    ''' </summary>
    Public Sub New(ByVal viewType As DialogViewTypes, ByVal enabled As Boolean)
        _ViewType = viewType            'Pass parameters to property procedure 
        _Enabled = enabled
    End Sub

    Public Property DialogViewType() As DialogViewTypes
        Get
            Return Me._ViewType
        End Get
        Set(ByVal Value As DialogViewTypes)
            Me._ViewType = Value
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return Me._Enabled
        End Get
        Set(ByVal Value As Boolean)
            Me._Enabled = Value
        End Set
    End Property

    Public Sub WndProc(ByRef m As Message)      'Workfunction must be called in form wndproc

        If Me._Enabled Then
            If m.Msg = 289 Then
                Dim d As Integer = m.LParam
                ' Repeats of message 289 for the same dialog send nothing, so changing
                ' DialogViewType while that dialog stays open has no effect until a different
                ' handle arrives.
                If d <> Me._LastDialogHandle Then
                    Dim tempWindow As Integer
                    tempWindow = CInt(Me.FindWindowEx(CInt(d), 0, "SHELLDLL_DefView", ""))
                    ' The view value travels in wParam as the command identifier, and lParam is 0.
                    Me.SendMessage(CInt(tempWindow), WM_COMMAND, CInt(Me._ViewType), 0)
                    Me._LastDialogHandle = d
                End If
            End If
        End If

    End Sub
End Class
End Namespace
