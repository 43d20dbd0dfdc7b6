Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The resources of My/Resources.resx. HT580 is kept as the bytes of its .ico file and read
    ''' into an Icon on each call.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("OneTwoComm.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property HT580() As Global.System.Drawing.Icon
            Get
                Return New Global.System.Drawing.Icon(New Global.System.IO.MemoryStream(GetBytes("HT580")))
            End Get
        End Property

        Friend ReadOnly Property multidll() As Byte()
            Get
                Return GetBytes("multidll")
            End Get
        End Property

        Friend ReadOnly Property OnlineDll() As Byte()
            Get
                Return GetBytes("OnlineDll")
            End Get
        End Property

        Private Function GetBytes(ByVal Name As String) As Byte()
            Return CType(ResourceManager.GetObject(Name), Byte())
        End Function

    End Module

End Namespace
