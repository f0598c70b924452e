' Part of the Excel stand-in's Application: RegisterXLL and the calculation of cells that call the
' registered add-in functions (what Excel does with an Excel-DNA .xll). No compile-time reference to
' the Excel-DNA stand-in: its types are found by name in the loaded add-in.
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Application
        Private ReadOnly _udfs As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _addIns As New List(Of Object)
        Private _udfCall As Regex
        Private _dna As Assembly
        Private _caller As Range
        Private _xllDir As String
        Private Shared ReadOnly RefPattern As New Regex("^(('[^']+'|[^'!(),""]+)!)?\$?[A-Za-z]{1,3}\$?\d+(:\$?[A-Za-z]{1,3}\$?\d+)?$")

        ''' <summary>The cell whose formula is being computed (Nothing outside a calculation).</summary>
        Public ReadOnly Property Caller As Object
            Get
                Return _caller
            End Get
        End Property

        ''' <summary>Loads the add-in assembly at Filename, runs its IExcelAddIn.AutoOpen and registers its [ExcelFunction] methods.</summary>
        Public Function RegisterXLL(Filename As String) As Boolean
            ' Only a missing file gives False here; a file that does not load as a .NET assembly
            ' makes LoadFrom throw, where Excel's RegisterXLL returns False when the code resource
            ' fails to load.
            If Not IO.File.Exists(Filename) Then Return False
            If _udfCall Is Nothing Then AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Loaded
            _xllDir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Filename))
            Dim asm = Assembly.LoadFrom(Filename)
            For Each t In asm.GetTypes()
                Dim addIn = t.GetInterfaces().FirstOrDefault(Function(i) i.FullName = "ExcelDna.Integration.IExcelAddIn")
                If addIn IsNot Nothing AndAlso Not t.IsAbstract Then
                    _dna = addIn.Assembly
                    Dim o = Activator.CreateInstance(t)
                    _addIns.Add(o)
                    addIn.GetMethod("AutoOpen").Invoke(o, Nothing)
                End If
                ' Only public static methods that carry ExcelFunction are registered here;
                ' Excel-DNA without explicit exports also registers other public static methods of
                ' the add-in.
                For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                    Dim a = m.GetCustomAttributes(False).FirstOrDefault(Function(x) x.GetType().Name = "ExcelFunctionAttribute")
                    If a Is Nothing Then Continue For
                    _dna = a.GetType().Assembly
                    Dim n = TryCast(a.GetType().GetProperty("Name")?.GetValue(a), String)
                    _udfs(If(String.IsNullOrEmpty(n), m.Name, n)) = m
                Next
            Next
            _udfCall = New Regex("(?<![\w.$])(" & String.Join("|", _udfs.Keys.Select(AddressOf Regex.Escape)) & ")\s*\(", RegexOptions.IgnoreCase)
            Return True
        End Function

        ''' <summary>
        ''' A dependency of the add-in resolves to the assembly of that name already loaded (e.g. ExcelDna.Integration),
        ''' else to name.dll beside the add-in.
        ''' </summary>
        Private Function Loaded(sender As Object, e As ResolveEventArgs) As Assembly
            Dim n = New AssemblyName(e.Name).Name
            Dim a = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(x) x.GetName().Name = n)
            If a IsNot Nothing Then Return a
            Dim p = IO.Path.Combine(If(_xllDir, ""), n & ".dll")
            Return If(IO.File.Exists(p), Assembly.LoadFrom(p), Nothing)
        End Function

        Friend Sub CloseAddIns()
            For Each o In _addIns
                o.GetType().GetInterface("ExcelDna.Integration.IExcelAddIn").GetMethod("AutoClose").Invoke(o, Nothing)
            Next
            _addIns.Clear()
        End Sub

        Friend Function CallsUdf(formula As String) As Boolean
            Return _udfCall IsNot Nothing AndAlso FindCall(formula).Success
        End Function

        ''' <summary>The first registered-function call outside string literals.</summary>
        Private Function FindCall(text As String) As Match
            Dim masked = Regex.Replace(text, """[^""]*""", Function(m) New String("_"c, m.Length))
            Return _udfCall.Match(masked)
        End Function

        ''' <summary>
        ''' Computes a formula of cell (row, col): each call of a registered function is computed through it
        ''' and put back as a literal; ClosedXML evaluates what is left. Gives an Excel value.
        ''' </summary>
        Friend Function EvalFormula(ws As Worksheet, row As Integer, col As Integer, text As String) As Object
            text = text.Trim().TrimStart("="c)
            Do
                Dim m = FindCall(text)
                If Not m.Success Then Exit Do
                Dim close = Matching(text, m.Index + m.Length - 1)
                Dim result = CallUdf(ws, row, col, _udfs(m.Groups(1).Value), SplitArgs(text.Substring(m.Index + m.Length, close - m.Index - m.Length)))
                If m.Index = 0 AndAlso close = text.Length - 1 Then Return result
                text = text.Substring(0, m.Index) & Literal(result) & text.Substring(close + 1)
            Loop
            Try
                Return XlErr.FromXl(ws.Xl.Evaluate(text, ws.Xl.Cell(row, col).Address.ToStringRelative()), True)
            Catch ex As Exception
                Return XlErr.ToCode(ClosedXML.Excel.XLError.IncompatibleValue)
            End Try
        End Function

        ''' <summary>Index of the ")" closing the "(" at open, skipping string literals.</summary>
        Friend Shared Function Matching(text As String, open As Integer) As Integer
            Dim depth = 0, quoted = False
            For i = open To text.Length - 1
                If text(i) = """"c Then quoted = Not quoted
                If quoted Then Continue For
                If text(i) = "("c Then depth += 1
                If text(i) = ")"c Then depth -= 1
                If depth = 0 Then Return i
            Next
            Throw Application.BadRef()
        End Function

        Private Shared Function SplitArgs(s As String) As List(Of String)
            Dim res As New List(Of String), depth = 0, quoted = False, start = 0
            For i = 0 To s.Length - 1
                If s(i) = """"c Then quoted = Not quoted
                If quoted Then Continue For
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1
                If s(i) = ","c AndAlso depth = 0 Then res.Add(s.Substring(start, i - start)) : start = i + 1
            Next
            If s.Trim() <> "" OrElse res.Count > 0 Then res.Add(s.Substring(start))
            Return res
        End Function

        Private Shared Function Literal(v As Object) As String
            Dim e = XlErr.ErrorText(v)
            If e IsNot Nothing Then Return e
            If TypeOf v Is String Then Return """" & CStr(v).Replace("""", """""") & """"
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If v Is Nothing Then Return "0"
            Return Convert.ToDouble(v).ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Calls a registered function with arguments passed as Excel-DNA passes them.</summary>
        Private Function CallUdf(ws As Worksheet, row As Integer, col As Integer, m As MethodInfo, texts As List(Of String)) As Object
            Dim ps = m.GetParameters()
            Dim args(ps.Length - 1) As Object
            Dim saved = _caller
            Try
                For i = 0 To ps.Length - 1
                    Dim t = If(i < texts.Count, texts(i).Trim(), "")
                    Dim raw As Object = Type.Missing
                    If t <> "" Then raw = If(RefPattern.IsMatch(t) OrElse IsName(ws, t), ws.Range(t), EvalFormula(ws, row, col, t))
                    args(i) = Coerce(raw, ps(i))
                Next
                _caller = ws.Cells(row, col)
                Return FromDna(m.Invoke(Nothing, args))
            Catch ex As Exception
                Return XlErr.ToCode(ClosedXML.Excel.XLError.IncompatibleValue)
            Finally
                _caller = saved
            End Try
        End Function

        Private Shared Function IsName(ws As Worksheet, t As String) As Boolean
            Return ws.Xl.DefinedNames.Contains(t) OrElse ws.Parent.Xl.DefinedNames.Contains(t)
        End Function

        Private Function Coerce(raw As Object, p As ParameterInfo) As Object
            Dim t = p.ParameterType
            Dim r = TryCast(raw, Range)
            If r IsNot Nothing AndAlso t Is GetType(Object) AndAlso AllowsReference(p) Then
                Return Activator.CreateInstance(_dna.GetType("ExcelDna.Integration.ExcelReference"), r.Row - 1, r.Row + r.Rows.Count - 2, r.Column - 1, r.Column + r.Columns.Count - 2, r.Worksheet)
            End If
            Dim v = If(r Is Nothing, raw, r.Value2)
            If t Is GetType(Object) Then Return If(v Is Type.Missing, _dna.GetType("ExcelDna.Integration.ExcelMissing").GetField("Value").GetValue(Nothing), ToDna(v))
            If v Is Type.Missing OrElse v Is Nothing Then Return If(t Is GetType(String), "", Activator.CreateInstance(t))
            If XlErr.ErrorText(v) IsNot Nothing OrElse TypeOf v Is Array Then Throw New InvalidCastException()
            If t Is GetType(String) AndAlso TypeOf v Is Double Then Return CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture)
            If t Is GetType(String) AndAlso TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            Return Convert.ChangeType(If(TypeOf v Is String AndAlso t IsNot GetType(String), CDbl(v), v), t, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function AllowsReference(p As ParameterInfo) As Boolean
            Dim a = p.GetCustomAttributes(False).FirstOrDefault(Function(x) x.GetType().Name = "ExcelArgumentAttribute")
            Return a IsNot Nothing AndAlso CBool(a.GetType().GetProperty("AllowReference").GetValue(a))
        End Function

        ''' <summary>
        ''' Values as Excel-DNA passes them: a 0-based object[,] for several cells, ExcelEmpty for an empty
        ''' cell, ExcelError for an error. Also what the Excel-DNA stand-in's xlCoerce answers.
        ''' </summary>
        Public Function ToDna(v As Object) As Object
            Dim arr = TryCast(v, Array)
            If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                Dim res(arr.GetLength(0) - 1, arr.GetLength(1) - 1) As Object
                For i = 0 To res.GetUpperBound(0)
                    For j = 0 To res.GetUpperBound(1)
                        res(i, j) = ToDna(arr.GetValue(i + arr.GetLowerBound(0), j + arr.GetLowerBound(1)))
                    Next
                Next
                Return res
            End If
            If v Is Nothing Then Return _dna.GetType("ExcelDna.Integration.ExcelEmpty").GetField("Value").GetValue(Nothing)
            If XlErr.ErrorText(v) IsNot Nothing Then Return [Enum].ToObject(_dna.GetType("ExcelDna.Integration.ExcelError"), CInt(v) - XlErr.Base)
            Return v
        End Function

        ''' <summary>An add-in function's result as a cell value: the top-left of an array, ExcelError as an error code.</summary>
        Private Shared Function FromDna(v As Object) As Object
            Dim arr = TryCast(v, Array)
            If arr IsNot Nothing AndAlso arr.Rank = 2 Then v = arr.GetValue(arr.GetLowerBound(0), arr.GetLowerBound(1))
            If v Is Nothing OrElse v.GetType().Name = "ExcelEmpty" OrElse v.GetType().Name = "ExcelMissing" Then Return 0.0
            If v.GetType().Name = "ExcelError" Then Return XlErr.Base + CInt(v)
            If TypeOf v Is String OrElse TypeOf v Is Boolean Then Return v
            If TypeOf v Is Date Then Return CDate(v).ToOADate()
            Return Convert.ToDouble(v)
        End Function
    End Class
End Namespace
