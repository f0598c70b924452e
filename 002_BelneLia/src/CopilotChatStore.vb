Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Xml
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

''' <summary>
''' Stores a chat history inside an Excel workbook as a custom XML part. The part's text is a base64
''' blob holding the JSON message list, encrypted and then authenticated. Every member is shared,
''' and the private constructor blocks instances.
''' </summary>
Friend NotInheritable Class CopilotChatStore
    ''' <summary>
    ''' Namespace URI that identifies this store's parts. FindParts matches it ignoring case, and
    ''' Save writes it as the default namespace of the root chat element.
    ''' </summary>
    Private Const Ns As String = "urn:alvivex:aichat"
    ''' <summary>
    ''' Limit applied by Trim on both save and load, so only the newest 80 valid messages survive.
    ''' </summary>
    Private Const MaxMessages As Integer = 80
    ''' <summary>
    ''' DeriveKey hashes this together with a purpose label to build separate AES and HMAC keys.
    ''' Changing it makes every previously saved history fail the MAC check and load as unreadable.
    ''' </summary>
    Private Const KeyMaterial As String = "AlviVex.AiChat.v1.urn:alvivex:aichat.<KEY_MATERIAL_PLACEHOLDER>"
    ''' <summary>
    ''' Text placed in every failed SaveResult built by Fail.
    ''' </summary>
    Private Const CannotSave As String = "Không ghi được lịch sử vào file."

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Messages is never Nothing when returned from Load. Ok is False only when parts could not be
    ''' enumerated, or when data existed and no part could be read.
    ''' </summary>
    Friend Class LoadResult
        Friend Ok As Boolean
        Friend Messages As List(Of AiChatMessage)
    End Class

    ''' <summary>
    ''' Message stays empty on success and carries CannotSave on failure.
    ''' </summary>
    Friend Class SaveResult
        Friend Ok As Boolean
        Friend Message As String = ""
    End Class

    ''' <summary>
    ''' Parts are tried in enumeration order, and the first one that reads, authenticates, decrypts
    ''' and parses is returned at once. Any later parts are ignored.
    ''' </summary>
    Friend Shared Function Load(wb As Excel.Workbook) As LoadResult
        Dim r As New LoadResult() With {
            .Ok = True,
            .Messages = New List(Of AiChatMessage)()
        }

        If wb Is Nothing Then Return r

        Dim parts As List(Of Office.CustomXMLPart)

        Try
            parts = FindParts(wb)
        Catch
            r.Ok = False
            Return r
        End Try

        If parts.Count = 0 Then Return r

        Dim hadPayload = False
        Dim readFailed = False

        For Each part In parts
            Dim payload = ""

            If Not TryReadPayload(part, payload) Then
                readFailed = True
                Continue For
            End If

            ' Parts with an empty payload are skipped without counting as a failure.
            If payload.Length = 0 Then Continue For

            hadPayload = True

            Dim plain = Decrypt(payload)

            If plain Is Nothing Then
                readFailed = True
                Continue For
            End If

            Try
                r.Messages = ParseMessages(plain)
                r.Ok = True
                Return r
            Catch
                readFailed = True
            End Try
        Next

        ' Failure needs both a part that held data and some failed step. If every part was empty,
        ' the result stays Ok with no messages, even when a read threw.
        If hadPayload AndAlso readFailed Then
            r.Ok = False
        End If

        Return r
    End Function

    ''' <summary>
    ''' Messages are normalised by Trim first. A list with no user or assistant message that has
    ''' content therefore becomes a Clear, removing the stored history instead of writing an empty
    ''' one.
    ''' </summary>
    Friend Shared Function Save(
        wb As Excel.Workbook,
        messages As IList(Of AiChatMessage)) _
        As SaveResult

        Dim list = Trim(messages)

        If list.Count = 0 Then
            Return Clear(wb)
        End If

        If wb Is Nothing OrElse IsReadOnly(wb) Then
            Return Fail()
        End If

        Dim xml As String

        Try
            ' The root element's text holds the whole payload as a single base64 string.
            xml =
                "<chat xmlns=""" & Ns & """ v=""1"">" &
                Encrypt(ToJson(list)) &
                "</chat>"

            ' All existing store parts are deleted before the single new one is added, so a
            ' successful Save leaves exactly one part for Load to find.
            For Each part In FindParts(wb)
                part.Delete()
            Next

            ' Clearing Saved makes Excel treat the workbook as modified. The part only persists
            ' when the workbook file itself is written.
            wb.CustomXMLParts.Add(xml)
            MarkDirty(wb)

            Return New SaveResult() With {
                .Ok = True
            }
        Catch
            Return Fail()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every matching part. The workbook is marked dirty only if something was deleted, so
    ''' clearing an empty store leaves its saved state unchanged.
    ''' </summary>
    Friend Shared Function Clear(wb As Excel.Workbook) _
        As SaveResult

        If wb Is Nothing OrElse IsReadOnly(wb) Then
            Return Fail()
        End If

        Try
            Dim parts = FindParts(wb)

            For Each part In parts
                part.Delete()
            Next

            If parts.Count > 0 Then
                MarkDirty(wb)
            End If

            Return New SaveResult() With {
                .Ok = True
            }
        Catch
            Return Fail()
        End Try
    End Function

    Private Shared Function Fail() As SaveResult

        Return New SaveResult() With {
            .Ok = False,
            .Message = CannotSave
        }
    End Function

    ''' <summary>
    ''' Skips built-in parts and keeps each remaining part whose namespace equals Ns ignoring case,
    ''' in collection order.
    ''' </summary>
    Private Shared Function FindParts(wb As Excel.Workbook) _
        As List(Of Office.CustomXMLPart)

        Dim result As New List(Of Office.CustomXMLPart)()

        For Each raw In wb.CustomXMLParts

            Dim part = CType(raw, Office.CustomXMLPart)

            If part Is Nothing Then Continue For
            If part.BuiltIn Then Continue For

            If String.Equals(
                part.NamespaceURI,
                Ns,
                StringComparison.OrdinalIgnoreCase) Then

                result.Add(part)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Blank XML or a missing root still returns True with an empty payload. False comes only from
    ''' an exception while reading or parsing.
    ''' </summary>
    Private Shared Function TryReadPayload(
        part As Office.CustomXMLPart,
        ByRef payload As String) As Boolean

        payload = ""

        Try
            Dim x = part.XML

            If String.IsNullOrWhiteSpace(x) Then
                Return True
            End If

            Dim doc As New XmlDocument()
            doc.LoadXml(x)

            If doc.DocumentElement Is Nothing Then
                Return True
            End If

            Dim sb As New StringBuilder()
            Dim inner = doc.DocumentElement.InnerText

            ' Whitespace is stripped from the root's text so that line breaks or indentation
            ' inside the base64 do not break Convert.FromBase64String.
            For Each ch In inner
                If Not Char.IsWhiteSpace(ch) Then
                    sb.Append(ch)
                End If
            Next

            payload = sb.ToString()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces a JSON array of objects with string keys role and content, the shape ParseMessages
    ''' reads back.
    ''' </summary>
    Private Shared Function ToJson(
        messages As IList(Of AiChatMessage)) _
        As String

        Dim rows As New List(Of Dictionary(Of String, String))()

        For Each m In messages
            rows.Add(New Dictionary(Of String, String) From {
                {"role", m.Role},
                {"content", m.Content}
            })
        Next

        Return (New JavaScriptSerializer()) _
               .Serialize(rows)
    End Function

    Private Shared Function ParseMessages(
        json As String) As List(Of AiChatMessage)

        Dim result As New List(Of AiChatMessage)()
        ' DeserializeObject returns JSON arrays as object arrays and JSON objects as Dictionary(Of
        ' String, Object). Invalid JSON throws, and Load counts that as a failed part.
        Dim model = (New JavaScriptSerializer()) _
                    .DeserializeObject(json)

        For Each item In AsItems(model)

            Dim row = TryCast(
                item,
                Dictionary(Of String, Object))

            If row Is Nothing Then Continue For

            result.Add(New AiChatMessage() With {
                .Role = DictStr(row, "role"),
                .Content = DictStr(row, "content")
            })
        Next

        ' Loaded history passes through the same Trim rules as saved history.
        Return Trim(result)
    End Function

    ''' <summary>
    ''' Builds fresh copies. Roles are trimmed and lowercased, and only user and assistant are kept.
    ''' Null or empty content is dropped, but whitespace-only content is kept.
    ''' </summary>
    Private Shared Function Trim(
        messages As IList(Of AiChatMessage)) _
        As List(Of AiChatMessage)

        Dim result As New List(Of AiChatMessage)()

        If messages Is Nothing Then Return result

        For Each m In messages

            If m Is Nothing Then Continue For

            Dim role = If(
                m.Role,
                "").Trim().ToLowerInvariant()

            If role <> "user" AndAlso role <> "assistant" Then
                Continue For
            End If

            Dim content = If(m.Content, "")
            If content.Length = 0 Then Continue For

            result.Add(New AiChatMessage() With {
                .Role = role,
                .Content = content
            })
        Next

        ' Keeps the tail of the list. For example, 100 valid messages give GetRange(20, 80), which
        ' is items 20 through 99.
        If result.Count > MaxMessages Then
            Return result.GetRange(
                result.Count - MaxMessages,
                MaxMessages)
        End If

        Return result
    End Function

    Private Shared Function Encrypt(plain As String) _
        As String

        Dim source = Encoding.UTF8.GetBytes(
            If(plain, ""))

        Dim iv(15) As Byte
        Dim cipher() As Byte
        Dim body() As Byte
        Dim mac() As Byte
        Dim result() As Byte

        ' A new random IV on every call means the same history encrypts to different bytes each
        ' time.
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(iv)
        End Using

        Using algo = Aes.Create()
            algo.KeySize = 256
            algo.Mode = CipherMode.CBC
            algo.Padding = PaddingMode.PKCS7
            algo.Key = DeriveKey("aes")
            algo.IV = iv

            Using enc = algo.CreateEncryptor()
                cipher = enc.TransformFinalBlock(
                    source,
                    0,
                    source.Length)
            End Using
        End Using

        ' The bound is an upper index, so the length is 17 + cipher.Length. Byte 0 is the version,
        ' bytes 1 to 16 are the IV, and the ciphertext starts at 17. For example, 40 plaintext
        ' bytes pad to 48, giving a body of 65 bytes.
        body = New Byte(16 + cipher.Length) {}
        body(0) = 1

        Buffer.BlockCopy(
            iv,
            0,
            body,
            1,
            iv.Length)

        Buffer.BlockCopy(
            cipher,
            0,
            body,
            17,
            cipher.Length)

        ' The MAC covers the version, IV and ciphertext, so altering any of them is detected
        ' before decryption.
        Using hmac = New HMACSHA256(
            DeriveKey("mac"))

            mac = hmac.ComputeHash(body)
        End Using

        ' The minus one turns the upper bound into an exact length. In the example, 65 + 32 = 97
        ' bytes.
        result = New Byte(body.Length + mac.Length - 1) {}

        Buffer.BlockCopy(
            body,
            0,
            result,
            0,
            body.Length)

        Buffer.BlockCopy(
            mac,
            0,
            result,
            body.Length,
            mac.Length)

        Return Convert.ToBase64String(result)
    End Function

    ''' <summary>
    ''' Any problem returns Nothing instead of throwing: bad base64, wrong version, MAC mismatch,
    ''' padding or decoding errors.
    ''' </summary>
    Private Shared Function Decrypt(
        payload As String) As String

        Try
            Dim raw = Convert.FromBase64String(payload)

            ' 65 bytes is the smallest possible blob: 1 version byte, 16 IV bytes, one 16-byte
            ' ciphertext block and 32 MAC bytes. PKCS7 always adds at least one block.
            If raw.Length < 65 OrElse raw(0) <> 1 Then
                Return Nothing
            End If

            Dim macSize = 32
            Dim bodySize = raw.Length - macSize
            Dim body(bodySize - 1) As Byte
            Dim mac(macSize - 1) As Byte

            Buffer.BlockCopy(
                raw,
                0,
                body,
                0,
                bodySize)

            Buffer.BlockCopy(
                raw,
                bodySize,
                mac,
                0,
                macSize)

            Dim expected() As Byte

            Using hmac = New HMACSHA256(
                DeriveKey("mac"))

                expected = hmac.ComputeHash(body)
            End Using

            ' The MAC is verified before any AES work, so altered data never reaches the
            ' decryptor.
            If Not FixedEquals(mac, expected) Then
                Return Nothing
            End If

            Dim iv(15) As Byte
            ' Ciphertext length is the body minus the version and IV bytes. A 97-byte blob gives
            ' bodySize 65 and cLen 48.
            Dim cLen = bodySize - 17
            Dim cipher(cLen - 1) As Byte

            Buffer.BlockCopy(
                body,
                1,
                iv,
                0,
                iv.Length)

            Buffer.BlockCopy(
                body,
                17,
                cipher,
                0,
                cLen)

            Using algo = Aes.Create()
                algo.KeySize = 256
                algo.Mode = CipherMode.CBC
                algo.Padding = PaddingMode.PKCS7
                algo.Key = DeriveKey("aes")
                algo.IV = iv

                Using dec = algo.CreateDecryptor()
                    Dim plain As Byte() = dec.
                        TransformFinalBlock(
                            cipher,
                            0,
                            cipher.Length)

                    Return Encoding.UTF8.
                           GetString(plain)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' SHA-256 of the key material plus a purpose label yields 32 bytes. That matches the AES-256
    ''' key size and also serves as the HMAC key. The labels aes and mac give different keys.
    ''' </summary>
    Private Shared Function DeriveKey(
        purpose As String) As Byte()

        Dim seed = Encoding.UTF8.GetBytes(
            KeyMaterial & "|" & purpose)

        Using sha = SHA256.Create()
            Return sha.ComputeHash(seed)
        End Using
    End Function

    ''' <summary>
    ''' ORs the XOR of every byte pair and visits all bytes wherever the first difference lies.
    ''' Running time therefore depends only on length.
    ''' </summary>
    Private Shared Function FixedEquals(
        a() As Byte,
        b() As Byte) As Boolean

        If a Is Nothing OrElse
           b Is Nothing OrElse
           a.Length <> b.Length Then
            Return False
        End If

        Dim diff = 0

        For i = 0 To a.Length - 1
            diff = diff Or (a(i) Xor b(i))
        Next

        Return diff = 0
    End Function

    ''' <summary>
    ''' If reading the property throws, the workbook is treated as writable. The later part
    ''' operations inside Save's or Clear's Try then decide the result.
    ''' </summary>
    Private Shared Function IsReadOnly(
        wb As Excel.Workbook) As Boolean

        Try
            Return wb.ReadOnly
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors while setting Saved are swallowed, so a part change that already succeeded is still
    ''' reported as Ok.
    ''' </summary>
    Private Shared Sub MarkDirty(
        wb As Excel.Workbook)

        Try
            wb.Saved = False
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Convert.ToString turns non-string JSON values, such as numbers, into text.
    ''' </summary>
    Private Shared Function DictStr(
        row As Dictionary(Of String, Object),
        key As String) As String

        If row Is Nothing OrElse
           Not row.ContainsKey(key) OrElse
           row(key) Is Nothing Then
            Return ""
        End If

        Return Convert.ToString(
            row(key))
    End Function

    ''' <summary>
    ''' Any top-level value other than an ArrayList or object array yields no items. A single JSON
    ''' object or a scalar therefore loads as an empty history with Ok.
    ''' </summary>
    Private Shared Function AsItems(
        value As Object) As IEnumerable

        If value Is Nothing Then
            Return New Object() {}
        End If

        Dim list = TryCast(
            value,
            ArrayList)

        If list IsNot Nothing Then
            Return list
        End If

        Dim arr = TryCast(
            value,
            Object())

        If arr IsNot Nothing Then
            Return arr
        End If

        Return New Object() {}
    End Function
End Class
