Option Strict On
Option Explicit On

Namespace My.Resources

    ' Checked in because dotnet build runs no resource designer; kept as that designer writes it.
    ' The images in Resources.resx are blank placeholders.
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("PriteNor.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Connect_Pending() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Connect_Pending", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Connected() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Connected", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Disconnected() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Disconnected", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FolderOpen() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("FolderOpen", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Printer() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Printer", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PrintPreviewIcon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PrintPreviewIcon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property HeaderIcon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("HeaderIcon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ConnectIcon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ConnectIcon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DownloadIcon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DownloadIcon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LTSMemDump() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("LTSMemDump", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property UploadIcon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("UploadIcon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MacroIcon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MacroIcon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ScopeMsg() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ScopeMsg", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Schematic_Symbol_Start() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Schematic_Symbol_Start", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Schematic_Symbol_End() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Schematic_Symbol_End", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Schematic_Symbol_Ghost() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Schematic_Symbol_Ghost", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Schematic_Symbol_Reflection_Pass() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Schematic_Symbol_Reflection_Pass", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Schematic_Symbol_Reflection_Fail() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Schematic_Symbol_Reflection_Fail", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Schematic_Symbol_Splice_Pass() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Schematic_Symbol_Splice_Pass", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Schematic_Symbol_Splice_Fail() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Schematic_Symbol_Splice_Fail", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Schematic_Symbol_Gain_Pass() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Schematic_Symbol_Gain_Pass", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Schematic_Symbol_Gain_Fail() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Schematic_Symbol_Gain_Fail", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
