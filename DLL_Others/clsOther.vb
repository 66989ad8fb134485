''' <summary>
''' Shared helpers for forms: one builds a DataGridView text or combo column from plain arguments,
''' and the others turn text to and from Base64 AES ciphertext. Both AES methods go through
''' aesTransform, which derives the key and IV from the key text. Every public method catches its
''' own exceptions, writes them to clsErrorLog, and returns without throwing: "" for the AES
''' methods, and no column added for addColumn.
''' </summary>
Public Class clsOther
    'piType 0: text-box column, 3: combo-box column holding parrItems
    'piSortMode is a DataGridViewColumnSortMode, piAlignment a DataGridViewContentAlignment of the cells
    Public Sub addColumn(ByVal pgrdGrid As DataGridView, ByVal psHeader As String, ByVal psDataPropertyName As String, ByVal piWidth As Integer, ByVal piType As Integer, ByVal pbVisible As Boolean, ByVal pbReadOnly As Boolean, Optional ByVal piSortMode As Integer = 1, Optional ByVal psFormat As String = Nothing, Optional ByVal piAlignment As Integer = 16, Optional ByVal parrItems() As String = Nothing)
        Try
            Dim oColumn As DataGridViewColumn
            ' Any piType other than 3 gives a text-box column, not only 0.
            If piType = 3 Then
                Dim oCombo As New DataGridViewComboBoxColumn
                If parrItems IsNot Nothing Then oCombo.Items.AddRange(parrItems)
                oColumn = oCombo
            Else
                oColumn = New DataGridViewTextBoxColumn
            End If
            ' The column's Name is the data field's name, so columns are found by field name, and
            ' two columns bound to the same field share a Name.
            oColumn.Name = psDataPropertyName
            oColumn.HeaderText = psHeader
            oColumn.DataPropertyName = psDataPropertyName
            ' A width of 0 or less keeps the grid's default width.
            If piWidth > 0 Then oColumn.Width = piWidth
            oColumn.Visible = pbVisible
            oColumn.ReadOnly = pbReadOnly
            ' The defaults are 1 (DataGridViewColumnSortMode.Automatic) and, for alignment, 16
            ' (DataGridViewContentAlignment.MiddleLeft).
            oColumn.SortMode = piSortMode
            oColumn.DefaultCellStyle.Format = psFormat
            oColumn.DefaultCellStyle.Alignment = piAlignment
            pgrdGrid.Columns.Add(oColumn)
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Sub
    'Deterministic: the key and IV come from psKey alone, so the same text gives the same Base64 text
    Private Function aesTransform(ByVal bData() As Byte, ByVal psKey As String, ByVal pbEncrypt As Boolean) As Byte()
        Using oAES As Aes = Aes.Create
            ' SHA-256 gives 32 bytes, which makes an AES-256 key; MD5 gives 16 bytes, one AES
            ' block, which fits the IV size.
            oAES.Key = SHA256.Create.ComputeHash(Encoding.UTF8.GetBytes(psKey))
            oAES.IV = MD5.Create.ComputeHash(Encoding.UTF8.GetBytes(psKey))
            ' TransformFinalBlock handles the whole buffer in one call with the default mode and
            ' padding. Decrypting with a different key usually fails the padding check and throws,
            ' which the public callers turn into "".
            Return If(pbEncrypt, oAES.CreateEncryptor, oAES.CreateDecryptor).TransformFinalBlock(bData, 0, bData.Length)
        End Using
    End Function
    Public Function AES_Encrypt(ByVal psText As String, ByVal psKey As String) As String
        Try
            Return Convert.ToBase64String(aesTransform(Encoding.UTF8.GetBytes(psText), psKey, True))
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return ""
        End Try
    End Function
    Public Function AES_Decrypt(ByVal psText As String, ByVal psKey As String) As String
        Try
            ' Text that is not valid Base64 throws in FromBase64String and likewise ends as "".
            Return Encoding.UTF8.GetString(aesTransform(Convert.FromBase64String(psText), psKey, False))
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return ""
        End Try
    End Function
End Class
