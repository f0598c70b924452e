' Stand-in for Excel's Application: the printing and export switches (issue [F]).
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Application
        Public Property Interactive As Boolean = True
        Public Property PrintCommunication As Boolean = True
        Public Property EnableAnimations As Boolean = True
        Public Property DisplayStatusBar As Boolean = True
        Public Property FormatStaleValues As Boolean = True
        ''' <summary>The printer pages are laid out for; "" while none is installed.</summary>
        Public Property ActivePrinter As String = ""

        ''' <summary>PDFsharp finds the machine's fonts (as it does on Windows) in every program that uses Excel.</summary>
        Shared Sub New()
            PdfFonts.Ensure()
        End Sub

        ''' <summary>The handle of the host's main window.</summary>
        Public ReadOnly Property Hwnd As Integer
            Get
                Return Process.GetCurrentProcess().MainWindowHandle.ToInt32()
            End Get
        End Property

        ''' <summary>Regional settings; only the list separator is kept here.</summary>
        Public ReadOnly Property International(Optional Index As Object = Nothing) As Object
            Get
                If CInt(Index) = XlApplicationInternational.xlListSeparator Then Return Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
                Throw New ArgumentException("International(" & CStr(Index) & ")")
            End Get
        End Property
    End Class

    Public Enum XlApplicationInternational
        xlListSeparator = 5
    End Enum
End Namespace
