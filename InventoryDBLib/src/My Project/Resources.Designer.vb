Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the images in My Project\Resources.resx.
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
                    resourceMan = New Global.System.Resources.ResourceManager("InventoryDBLib.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Private Function GetBitmap(ByVal name As String) As Global.System.Drawing.Bitmap
            Return CType(ResourceManager.GetObject(name, resourceCulture), Global.System.Drawing.Bitmap)
        End Function

        Friend ReadOnly Property accept() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("accept")
            End Get
        End Property

        Friend ReadOnly Property delete() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("delete")
            End Get
        End Property

        Friend ReadOnly Property pencil() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("pencil")
            End Get
        End Property

        Friend ReadOnly Property Waterperlmatt1() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("Waterperlmatt1")
            End Get
        End Property

        Friend ReadOnly Property Waterperlsgreen() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("Waterperlsgreen")
            End Get
        End Property

        Friend ReadOnly Property Waterperlsred() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("Waterperlsred")
            End Get
        End Property
    End Module
End Namespace
