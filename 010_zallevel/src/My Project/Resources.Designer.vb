Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' A strongly-typed resource class for Resources.resx.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("zallevel.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        ''' The text of app.config.
        ''' </summary>
        Friend ReadOnly Property app_config() As String
            Get
                Return ResourceManager.GetString("app_config", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property evvovel_desktop_client() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("evvovel_desktop_client", resourceCulture), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property white_cross_on_black() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("white_cross_on_black", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property pin_white() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("pin_white", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property folder_horizontal_open() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folder_horizontal_open", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_circle() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_circle", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
