'------------------------------------------------------------------------------
' My.Resources: the project's strongly typed resources (Resources.resx).
'------------------------------------------------------------------------------

Namespace My.Resources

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
                    resourceMan = New Global.System.Resources.ResourceManager("EvraVik.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = Value
            End Set
        End Property

        Friend ReadOnly Property anket16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("anket16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dosya16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dosya16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ekle16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ekle16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property gonder16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("gonder16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property info1() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("info1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tarih16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("tarih16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
