' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.
' It does not have the maker's hidden key: what is encrypted under a placeholder key (written as <NAME>) it
' cannot read, and DeserializeObject and DeserializeDataset give Nothing for such a key; ordinary keys work both ways.
Imports System.Globalization
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' (De)serialization of objects and datasets, optionally AES-encrypted with a key string, and
''' mapping of data rows to objects.
''' </summary>
Public NotInheritable Class Data

    ''' <summary>The object as XML bytes (XmlSerializer), encrypted with key when encrypt.</summary>
    Public Shared Function SerializeObject(Of T)(ByVal obj As T, Optional ByVal encrypt As Boolean = False, Optional ByVal key As String = "") As Byte()
        Using ms As New IO.MemoryStream
            Dim ser As New XmlSerializer(GetType(T))
            ser.Serialize(ms, obj)
            Return If(encrypt, Crypt(ms.ToArray(), key, True), ms.ToArray())
        End Using
    End Function

    ''' <summary>Inverse of SerializeObject; Nothing when the bytes cannot be decrypted or read.</summary>
    Public Shared Function DeserializeObject(Of T)(ByVal data As Byte(), Optional ByVal encrypted As Boolean = False, Optional ByVal key As String = "") As T
        If encrypted AndAlso IsPlaceholder(key) Then Return Nothing
        Try
            Using ms As New IO.MemoryStream(If(encrypted, Crypt(data, key, False), data))
                Return CType(New XmlSerializer(GetType(T)).Deserialize(ms), T)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The dataset with its schema as XML bytes, encrypted with key when encrypt.</summary>
    Public Shared Function SerializeDataset(ByVal ds As DataSet, Optional ByVal encrypt As Boolean = False, Optional ByVal key As String = "") As Byte()
        Using ms As New IO.MemoryStream
            ds.WriteXml(ms, XmlWriteMode.WriteSchema)
            Return If(encrypt, Crypt(ms.ToArray(), key, True), ms.ToArray())
        End Using
    End Function

    ''' <summary>Inverse of SerializeDataset.</summary>
    Public Shared Function DeserializeDataset(ByVal data As Byte(), Optional ByVal encrypted As Boolean = False, Optional ByVal key As String = "") As DataSet
        If encrypted AndAlso IsPlaceholder(key) Then Return Nothing
        Dim ds As New DataSet
        Using ms As New IO.MemoryStream(If(encrypted, Crypt(data, key, False), data))
            ds.ReadXml(ms, XmlReadMode.ReadSchema)
        End Using
        Return ds
    End Function

    ''' <summary>One new T per row, see DataRowToGeneric.</summary>
    Public Shared Function DataTableToList(Of T)(ByVal dt As DataTable) As List(Of T)
        Dim list As New List(Of T)
        For Each row As DataRow In dt.Rows
            list.Add(DataRowToGeneric(Of T)(row))
        Next
        Return list
    End Function

    ''' <summary>
    ''' A new T whose public properties and fields take the values of the row's columns of the
    ''' same name (any case), converted to their types; DBNull leaves a member unset. A row of
    ''' Nothing gives an empty T.
    ''' </summary>
    Public Shared Function DataRowToGeneric(Of T)(ByVal row As DataRow) As T
        Dim obj As Object = Activator.CreateInstance(GetType(T))
        If row Is Nothing Then Return CType(obj, T)
        Const flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
        For Each col As DataColumn In row.Table.Columns
            Dim value As Object = row(col)
            If IsDBNull(value) Then Continue For
            Dim prop As PropertyInfo = GetType(T).GetProperty(col.ColumnName, flags)
            If prop IsNot Nothing AndAlso prop.CanWrite Then
                prop.SetValue(obj, ToType(value, prop.PropertyType), Nothing)
            Else
                Dim fld As FieldInfo = GetType(T).GetField(col.ColumnName, flags)
                If fld IsNot Nothing Then fld.SetValue(obj, ToType(value, fld.FieldType))
            End If
        Next
        Return CType(obj, T)
    End Function

    Private Shared Function ToType(ByVal value As Object, ByVal target As Type) As Object
        target = If(Nullable.GetUnderlyingType(target), target)
        If target.IsInstanceOfType(value) Then Return value
        If target.IsEnum Then Return [Enum].ToObject(target, Convert.ToInt64(value, CultureInfo.InvariantCulture))
        Return Convert.ChangeType(value, target, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The object serialized (XmlSerializer) under a root element named rootName.</summary>
    Public Shared Function GenericToXML(ByVal obj As Object, Optional ByVal rootName As String = "NinjaAutoprov") As XmlDocument
        Dim doc As New XmlDocument
        Using ms As New IO.MemoryStream
            Dim ser As New XmlSerializer(obj.GetType(), New XmlRootAttribute(rootName))
            ser.Serialize(ms, obj)
            ms.Position = 0
            doc.Load(ms)
        End Using
        Return doc
    End Function

    ''' <summary>Inverse of GenericToXML; Nothing when the text cannot be read as a T.</summary>
    Public Shared Function XMLtoGeneric(Of T)(ByVal xml As String, Optional ByVal rootName As String = "NinjaAutoprov") As T
        Try
            Using r As New IO.StringReader(xml)
                Return CType(New XmlSerializer(GetType(T), New XmlRootAttribute(rootName)).Deserialize(r), T)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>A key written as &lt;NAME&gt;: the maker's hidden key, which this stand-in does not have.</summary>
    Private Shared Function IsPlaceholder(ByVal key As String) As Boolean
        Return key IsNot Nothing AndAlso key.Length > 2 AndAlso key.StartsWith("<") AndAlso key.EndsWith(">")
    End Function

    ''' <summary>
    ''' AES-256-CBC with the SHA-256 of the key string as key; the random IV leads the encrypted
    ''' bytes.
    ''' </summary>
    Private Shared Function Crypt(ByVal data As Byte(), ByVal key As String, ByVal encrypt As Boolean) As Byte()
        Using cipher As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
            cipher.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(key, "")))
            If encrypt Then
                cipher.GenerateIV()
                Using enc As ICryptoTransform = cipher.CreateEncryptor()
                    Dim body As Byte() = enc.TransformFinalBlock(data, 0, data.Length)
                    Dim output(cipher.IV.Length + body.Length - 1) As Byte
                    cipher.IV.CopyTo(output, 0)
                    body.CopyTo(output, cipher.IV.Length)
                    Return output
                End Using
            End If
            Dim iv(15) As Byte
            Array.Copy(data, iv, 16)
            cipher.IV = iv
            Using dec As ICryptoTransform = cipher.CreateDecryptor()
                Return dec.TransformFinalBlock(data, 16, data.Length - 16)
            End Using
        End Using
    End Function

End Class
