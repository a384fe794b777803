' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.
Imports System.Globalization
Imports System.Runtime.CompilerServices

''' <summary>
''' General helpers: GUIDs, SQL date literals, list joining and splitting, input checks.
''' </summary>
Public NotInheritable Class Common

    Public Enum Base64Coding
        UTF8
    End Enum

    ''' <summary>
    ''' Version numbers of the assembly that creates it, and its build date (the time the
    ''' assembly file was written).
    ''' </summary>
    Public Class AssemblyVersion
        Public ReadOnly Major, Minor, Build, Revision As Integer
        Public ReadOnly AssemblyDate As Date

        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Sub New()
            Dim asm As Reflection.Assembly = Reflection.Assembly.GetCallingAssembly()
            Dim v As Version = asm.GetName().Version
            Major = v.Major : Minor = v.Minor : Build = v.Build : Revision = v.Revision
            ' The code base is the file the assembly was loaded from, not a shadow copy.
            AssemblyDate = IO.File.GetLastWriteTime(New Uri(asm.CodeBase).LocalPath)
        End Sub
    End Class

    ''' <summary>A new random GUID as hex digits without dashes, cut to (or repeated up to) length characters.</summary>
    Public Shared Function NewGUID(ByVal length As Integer) As String
        Dim sb As New System.Text.StringBuilder
        Do While sb.Length < length
            sb.Append(Guid.NewGuid().ToString("N"))
        Loop
        Return sb.ToString(0, length)
    End Function

    ''' <summary>MySQL date literal (without quotes): yyyy-MM-dd, with HH:mm:ss when withTime.</summary>
    Public Shared Function MySqlDate(ByVal d As Date, Optional ByVal withTime As Boolean = False) As String
        Return d.ToString(If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>OLE DB (Access) date literal without the # delimiters: MM/dd/yyyy, with HH:mm:ss when withTime.</summary>
    Public Shared Function OleDbDate(Optional ByVal d As Date = Nothing, Optional ByVal withTime As Boolean = False) As String
        Return d.ToString(If(withTime, "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>SQLite date literal, quoted, in the text form SQLite stores dates: 'yyyy-MM-dd HH:mm:ss'.</summary>
    Public Shared Function SQLiteDate(ByVal d As Date) As String
        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>Joins the items with separator, each wrapped in prefix and suffix.</summary>
    Public Shared Function ArrayToString(ByVal list As IEnumerable, ByVal separator As String, Optional ByVal prefix As String = "", Optional ByVal suffix As String = "") As String
        Dim items As New List(Of String)
        For Each itm As Object In list
            items.Add(prefix & Convert.ToString(itm, CultureInfo.InvariantCulture) & suffix)
        Next
        Return String.Join(separator, items)
    End Function

    ''' <summary>Splits text at delimiter, each part converted to itemType.</summary>
    Public Shared Function StringToArrayList(ByVal text As String, ByVal delimiter As String, Optional ByVal itemType As Type = Nothing) As ArrayList
        Dim retArr As New ArrayList
        For Each s As String In Split(text, delimiter)
            retArr.Add(Convert.ChangeType(s, If(itemType, GetType(String)), CultureInfo.InvariantCulture))
        Next
        Return retArr
    End Function

    ''' <summary>Nothing or DBNull become the type's default ("" for String); other values are converted to the type.</summary>
    Public Shared Function NotNullValue(ByVal value As Object, ByVal valueType As Type) As Object
        If value Is Nothing OrElse IsDBNull(value) Then
            If valueType Is GetType(String) Then Return ""
            Return If(valueType.IsValueType, Activator.CreateInstance(valueType), Nothing)
        End If
        Return Convert.ChangeType(value, valueType, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' True when value has the plain form of the given kind. Phone: a phone or LICID identifier,
    ''' letters, digits and - _ . : only (no Base64 "+", "/" or "=").
    ''' </summary>
    Public Shared Function CheckInput(ByVal value As String, ByVal inputType As Enums.CheckInputType) As Boolean
        Select Case inputType
            Case Enums.CheckInputType.Phone
                Return value IsNot Nothing AndAlso Text.RegularExpressions.Regex.IsMatch(value, "^[A-Za-z0-9\-_.:]+$")
        End Select
        Return False
    End Function

    ''' <summary>Decodes Base64 text to a string in the given encoding; Nothing decodes to ""; throws on input that is not Base64.</summary>
    Public Shared Function Base64Decode(ByVal text As String, Optional ByVal coding As Base64Coding = Base64Coding.UTF8) As String
        Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(If(text, "")))
    End Function

End Class
