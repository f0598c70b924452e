Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to Resources.resx: the ribbon icons, the logo, the packed XLL and the
    ''' IntelliSense assembly that startup extracts.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("BelneLia.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Private Function Bitmap(name As String) As Global.System.Drawing.Bitmap
            Return CType(ResourceManager.GetObject(name), Global.System.Drawing.Bitmap)
        End Function

        Private Function Bytes(name As String) As Byte()
            Return CType(ResourceManager.GetObject(name), Byte())
        End Function

        Friend ReadOnly Property Logo() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("Logo")
            End Get
        End Property

        Friend ReadOnly Property agenda() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("agenda")
            End Get
        End Property

        Friend ReadOnly Property authorization() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("authorization")
            End Get
        End Property

        Friend ReadOnly Property calendar_with_day_off() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("calendar_with_day_off")
            End Get
        End Property

        Friend ReadOnly Property column() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("column")
            End Get
        End Property

        Friend ReadOnly Property column__1_() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("column__1_")
            End Get
        End Property

        Friend ReadOnly Property data_capture() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("data_capture")
            End Get
        End Property

        Friend ReadOnly Property exchange() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("exchange")
            End Get
        End Property

        Friend ReadOnly Property gohome_action_ir_10235() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("gohome_action_ir_10235")
            End Get
        End Property

        Friend ReadOnly Property inkjet() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("inkjet")
            End Get
        End Property

        Friend ReadOnly Property pdf() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("pdf")
            End Get
        End Property

        Friend ReadOnly Property printer() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("printer")
            End Get
        End Property

        Friend ReadOnly Property settings() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("settings")
            End Get
        End Property

        Friend ReadOnly Property trial() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("trial")
            End Get
        End Property

        Friend ReadOnly Property update() As Global.System.Drawing.Bitmap
            Get
                Return Bitmap("update")
            End Get
        End Property

        Friend ReadOnly Property Class_Library_AddIn_packed() As Byte()
            Get
                Return Bytes("Class_Library_AddIn_packed")
            End Get
        End Property

        Friend ReadOnly Property Class_Library_AddIn64_packed() As Byte()
            Get
                Return Bytes("Class_Library_AddIn64_packed")
            End Get
        End Property

        Friend ReadOnly Property ExcelDna_IntelliSense() As Byte()
            Get
                Return Bytes("ExcelDna_IntelliSense")
            End Get
        End Property
    End Module
End Namespace
