' Registers an XLL add-in with Excel and deletes workbook defined names that match a fixed list of
' worksheet function names. The application-level pass walks every open workbook and hands each
' one to the workbook-level pass. For each listed name, that pass asks ShouldDeleteShadowingName
' whether to delete it. Errors while reading or deleting names are swallowed, so that a single
' workbook cannot stop the rest of the run.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel

Module XllFunctionHelper
    ''' <summary>
    ''' These are the names looked up in each workbook; a name with no matching definition is
    ''' skipped.
    ''' </summary>
    Private ReadOnly UdfNames() As String = {
        "VND",
        "MyCurrentSheet",
        "FindColumnValue",
        "GetNamerange",
        "SUMCOLOR",
        "COUNTCOLOR"
    }

    Friend Sub RegisterXll(app As Microsoft.Office.Interop.Excel.Application, xllPath As String)
        If app Is Nothing Then
            Return
        End If

        If String.IsNullOrWhiteSpace(xllPath) Then
            Return
        End If

        Try
            app.RegisterXLL(xllPath)
        Catch ex As COMException When IsTypeMismatch(ex)
            ' If the early-bound call fails with DISP_E_TYPEMISMATCH, the same method is called
            ' again late-bound through reflection, with the path as its only argument.
            app.GetType().InvokeMember(
                "RegisterXLL",
                BindingFlags.InvokeMethod,
                Nothing,
                app,
                New Object() {xllPath})
        End Try
    End Sub

    Friend Sub RemoveShadowingUdfNames(app As Microsoft.Office.Interop.Excel.Application)
        If app Is Nothing Then
            Return
        End If

        Try
            Dim workbookCount As Integer = app.Workbooks.Count

            ' Excel collections are 1-based, so the loop runs from 1 through Count.
            For index As Integer = 1 To workbookCount
                RemoveShadowingUdfNames(app.Workbooks(index))
            Next
        Catch ex As Exception
            ' Keep registration resilient even if Excel blocks workbook enumeration temporarily.
        End Try
    End Sub

    Friend Sub RemoveShadowingUdfNames(wb As Microsoft.Office.Interop.Excel.Workbook)
        If wb Is Nothing Then
            Return
        End If

        Dim names As Microsoft.Office.Interop.Excel.Names = Nothing

        Try
            names = wb.Names
        Catch ex As Exception
            Return
        End Try

        If names Is Nothing Then
            Return
        End If

        For Each udfName In UdfNames
            Dim nm As Microsoft.Office.Interop.Excel.Name = Nothing

            Try
                ' Names.Item throws when the name is not defined, and that case is treated as
                ' absent.
                nm = names.Item(udfName)
            Catch ex As Exception
                nm = Nothing
            End Try

            If nm Is Nothing Then
                Continue For
            End If

            If ShouldDeleteShadowingName(nm) Then
                Try
                    nm.Delete()
                Catch ex As Exception
                    ' Ignore cleanup failures to avoid affecting workbook loading.
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' A name whose RefersTo contains ".xll" in any case is kept. If RefersTo cannot be read, the
    ''' name is deleted only when it is visible. Every other name is deleted. For example, RefersTo
    ''' "=Sheet1!$A$1" has no ".xll", so the function returns True.
    ''' </summary>
    Private Function ShouldDeleteShadowingName(nm As Microsoft.Office.Interop.Excel.Name) As Boolean
        Dim refersTo As String = Nothing

        Try
            refersTo = Convert.ToString(nm.RefersTo)
        Catch ex As Exception
            refersTo = Nothing
        End Try

        If refersTo IsNot Nothing AndAlso refersTo.IndexOf(".xll", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return False
        End If

        If refersTo Is Nothing Then
            Try
                Return nm.Visible
            Catch ex As Exception
                Return False
            End Try
        End If

        Return True
    End Function

    Private Function IsTypeMismatch(ex As COMException) As Boolean
        ' &H80020005 is the COM HRESULT DISP_E_TYPEMISMATCH.
        Return ex IsNot Nothing AndAlso ex.ErrorCode = &H80020005
    End Function
End Module
