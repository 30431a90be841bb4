'------------------------------------------------------------------------------
' Strongly typed access to the images in Resources.resx.
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZENLELIX.ExtendedTemplates.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Private Function GetBitmap(ByVal name As String) As System.Drawing.Bitmap
            Return CType(ResourceManager.GetObject(name), System.Drawing.Bitmap)
        End Function

        Friend ReadOnly Property Cable_Stayed_Two_Tower() As System.Drawing.Bitmap
            Get
                Return GetBitmap("Cable_Stayed_Two_Tower")
            End Get
        End Property

        Friend ReadOnly Property msPan20() As System.Drawing.Bitmap
            Get
                Return GetBitmap("msPan20")
            End Get
        End Property

        Friend ReadOnly Property tsRestoreFullView20() As System.Drawing.Bitmap
            Get
                Return GetBitmap("tsRestoreFullView20")
            End Get
        End Property

        Friend ReadOnly Property tsRotate3DView20() As System.Drawing.Bitmap
            Get
                Return GetBitmap("tsRotate3DView20")
            End Get
        End Property

        Friend ReadOnly Property tsZoomInOneStep20() As System.Drawing.Bitmap
            Get
                Return GetBitmap("tsZoomInOneStep20")
            End Get
        End Property

        Friend ReadOnly Property tsZoomOutOneStep20() As System.Drawing.Bitmap
            Get
                Return GetBitmap("tsZoomOutOneStep20")
            End Get
        End Property
    End Module
End Namespace
