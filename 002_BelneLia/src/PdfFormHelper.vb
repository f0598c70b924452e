''' <summary>
''' Copies a PDF to a new path with one AcroForm field set to a string, and reports success as a
''' Boolean instead of throwing. FillAcroFormField checks its inputs and creates the output folder.
''' It then opens the source in modify mode, sets /NeedAppearances, looks the field up through
''' FindAcroField, and saves.
''' </summary>
Public Module PdfFormHelper
   Public Const FieldCongTacNt As String = "Cong_tac_NT"

   Public Function FillAcroFormField(sourcePath As String, fieldName As String, fieldValue As String, outputPath As String) As Boolean
      If String.IsNullOrWhiteSpace(sourcePath) OrElse Not System.IO.File.Exists(sourcePath) Then
         Return False
      End If
      If String.IsNullOrWhiteSpace(fieldName) Then
         Return False
      End If
      ' For a bare file name GetDirectoryName gives an empty string, so no folder is created and
      ' the save goes to the current directory.
      Dim directoryPath As String = System.IO.Path.GetDirectoryName(outputPath)
      If Not String.IsNullOrWhiteSpace(directoryPath) AndAlso Not System.IO.Directory.Exists(directoryPath) Then
         System.IO.Directory.CreateDirectory(directoryPath)
      End If

      Try
         Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(sourcePath, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
            If doc.AcroForm Is Nothing Then
               Return False
            End If
            ' Only the value is changed, so this flag asks viewers to redraw field appearances
            ' instead of showing the old ones.
            SetNeedAppearances(doc)
            Dim field As PdfSharp.Pdf.AcroForms.PdfAcroField = FindAcroField(doc.AcroForm, fieldName)
            If field Is Nothing Then
               Return False
            End If

            Dim textField As PdfSharp.Pdf.AcroForms.PdfTextField = TryCast(field, PdfSharp.Pdf.AcroForms.PdfTextField)
            If textField IsNot Nothing Then
               ' A Nothing value is written as an empty string, which clears the field.
               textField.Value = New PdfSharp.Pdf.PdfString(If(fieldValue, String.Empty))
            Else
               field.Value = New PdfSharp.Pdf.PdfString(If(fieldValue, String.Empty))
            End If
            doc.Save(outputPath)
         End Using
         ' Success means the output file exists after the save; any exception in open, lookup or
         ' save returns False.
         Return System.IO.File.Exists(outputPath)
      Catch ex As System.Exception
         Return False
      End Try
   End Function

   Private Sub SetNeedAppearances(doc As PdfSharp.Pdf.PdfDocument)
      If doc.AcroForm Is Nothing Then
         Return
      End If
      ' Replaces an existing entry, or adds one otherwise, so the key appears once.
      If doc.AcroForm.Elements.ContainsKey("/NeedAppearances") Then
         doc.AcroForm.Elements("/NeedAppearances") = New PdfSharp.Pdf.PdfBoolean(True)
      Else
         doc.AcroForm.Elements.Add("/NeedAppearances", New PdfSharp.Pdf.PdfBoolean(True))
      End If
   End Sub

   Private Function FindAcroField(form As PdfSharp.Pdf.AcroForms.PdfAcroForm, fieldName As String) As PdfSharp.Pdf.AcroForms.PdfAcroField
      If form Is Nothing OrElse String.IsNullOrWhiteSpace(fieldName) Then
         Return Nothing
      End If
      ' Tries an exact name match first, then a case-insensitive scan, so "cong_tac_nt" finds
      ' "Cong_tac_NT".
      If form.Fields IsNot Nothing AndAlso form.Fields.Names.Contains(fieldName) Then
         Return form.Fields(fieldName)
      End If

      For Each fieldNameKey As String In form.Fields.Names
         Dim field As PdfSharp.Pdf.AcroForms.PdfAcroField = form.Fields(fieldNameKey)
         If field IsNot Nothing AndAlso String.Equals(field.Name, fieldName, System.StringComparison.OrdinalIgnoreCase) Then
            Return field
         End If
      Next

      Return Nothing
   End Function

End Module
