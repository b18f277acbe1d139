Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("NORTETRO.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property INITHEX() As String
            Get
                Return ResourceManager.GetString("INITHEX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property COMM_OPENSERVICESESSION() As String
            Get
                Return ResourceManager.GetString("COMM_OPENSERVICESESSION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property COMM_OPENPROGRAMMINGSESSION() As String
            Get
                Return ResourceManager.GetString("COMM_OPENPROGRAMMINGSESSION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RESET_DEVICE() As String
            Get
                Return ResourceManager.GetString("RESET_DEVICE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property COMM_OPENBOOTMODE() As String
            Get
                Return ResourceManager.GetString("COMM_OPENBOOTMODE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property COMM_DWN_PACKET() As String
            Get
                Return ResourceManager.GetString("COMM_DWN_PACKET", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property COMM_CLOSEBOOTMODE() As String
            Get
                Return ResourceManager.GetString("COMM_CLOSEBOOTMODE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property COMM_CLOSEPROGRAMMINGSESSION() As String
            Get
                Return ResourceManager.GetString("COMM_CLOSEPROGRAMMINGSESSION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property COMM_CLOSESERVICESESSION() As String
            Get
                Return ResourceManager.GetString("COMM_CLOSESERVICESESSION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INSERTIONNOTFOUND() As String
            Get
                Return ResourceManager.GetString("INSERTIONNOTFOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UPGRADEOK() As String
            Get
                Return ResourceManager.GetString("UPGRADEOK", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RETURN_ABORTUSER() As String
            Get
                Return ResourceManager.GetString("RETURN_ABORTUSER", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CONF_DEVICE() As String
            Get
                Return ResourceManager.GetString("CONF_DEVICE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERASE_DEVICE() As String
            Get
                Return ResourceManager.GetString("ERASE_DEVICE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property START_SEND_FRW() As String
            Get
                Return ResourceManager.GetString("START_SEND_FRW", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TOTAL_LINE_MOT() As String
            Get
                Return ResourceManager.GetString("TOTAL_LINE_MOT", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
