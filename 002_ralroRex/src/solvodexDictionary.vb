' A string-to-string map with case-insensitive keys that loads data from query strings, bytes,
' name-value collections, data tables and rows, session state, enums, lists and the public fields
' or properties of objects, and writes it back out as query strings, HTML, XML, data tables or
' typed objects. Each source-specific Add overload ends in Add(key, value), which accepts a
' repeated key only when it carries the same value. Add(Object, EnumListTypes) flattens an object
' into keys and ToClass rebuilds one from them, using the shared CachedFields and CachedProperties
' lookups. Option Compare Text makes this file's plain string = comparisons ignore case; that is
' separate from the dictionary's own OrdinalIgnoreCase key comparer.
Option Compare Text

Imports System.Collections.Concurrent

<Serializable>
Public Class solvodexDictionary
    Inherits Dictionary(Of String, String)
    Implements IDisposable

#Region " New "

    Public Sub New()
        ' Every constructor passes OrdinalIgnoreCase, so "Name" and "NAME" are one key; the other
        ' constructors then hand their source to the matching Add overload.
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub

    Public Sub New(ByVal key As String, value As String)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(key, value)
    End Sub

    ''' <summary>
    ''' The string is parsed as a query string; for example "a=1&amp;b=2" yields two entries.
    ''' </summary>
    Public Sub New(ByVal source As String)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source)
    End Sub

    Public Sub New(ByVal source As Byte())
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source)
    End Sub

    Public Sub New(ByVal source As Collections.Specialized.NameValueCollection)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source)
    End Sub

    Public Sub New(ByVal source As DataTable, keyColumnName As String, valueColumnName As String)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source, keyColumnName, valueColumnName)
    End Sub

    Public Sub New(ByVal source As DataView, keyColumnName As String, valueColumnName As String)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source, keyColumnName, valueColumnName)
    End Sub

    Public Sub New(ByVal source As DataRow)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source)
    End Sub

    Public Sub New(ByVal source As DataRowView)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source)
    End Sub

    ''' <summary>
    ''' The object is flattened by its own ListType, so the caller does not choose between fields
    ''' and properties.
    ''' </summary>
    Public Sub New(ByVal source As IymwDictionary)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source, source.ListType)
    End Sub

    Public Sub New(ByVal source As Object, listType As EnumListTypes)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source, listType)
    End Sub

    Public Sub New(ByVal source As List(Of String))
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source)
    End Sub

    Public Sub New(ByVal source As System.Web.HttpSessionStateBase)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Me.Add(source)
    End Sub

#End Region

#Region " Function - ToCopy "

    ''' <summary>
    ''' Builds a new instance entry by entry. When the flag is set, values for which
    ''' IsEmptyZeroFalse is true are left out; the original is not changed.
    ''' </summary>
    Public Function ToCopy(removeEmptyZeroFalseValues As Boolean) As solvodexDictionary
        Try
            Dim _result As New solvodexDictionary
            For Each kvp In Me
                If removeEmptyZeroFalseValues AndAlso kvp.Value.IsEmptyZeroFalse Then Continue For
                _result.Add(kvp.Key, kvp.Value)
            Next
            Return _result
        Catch ex As Exception
            ' Each failure is passed to Logger.LogException_LogOnly and its result is thrown, so
            ' the caller still receives an exception after logging.
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

#End Region

#Region " Function - ToString "

    ''' <summary>
    ''' The parameterless form keeps every entry. ToBytes relies on it, and its output can be read
    ''' back by the String constructor.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.ToString(False)
    End Function

    ''' <summary>
    ''' Keys and values are URL-encoded and joined with "&amp;". For example {name: "A&amp;B", x:
    ''' "1"} gives "name=A%26B&amp;x=1", which Add(String) decodes back through ParseQueryString.
    ''' </summary>
    Public Overloads Function ToString(removeEmptyZeroFalseValues As Boolean) As String
        Dim _list As New List(Of String)
        For Each kvp In Me
            If removeEmptyZeroFalseValues AndAlso kvp.Value.IsEmptyZeroFalse Then Continue For
            _list.Add(String.Format("{0}={1}", Web.HttpUtility.UrlEncode(kvp.Key), Web.HttpUtility.UrlEncode(kvp.Value)))
        Next
        Return String.Join("&", _list.ToArray)
    End Function

#End Region

#Region " Function - ContainsValue "

    ''' <summary>
    ''' Both sides are trimmed and lowercased before comparison, so a stored " Yes " matches "yes".
    ''' Unlike key lookup, this search runs through every entry.
    ''' </summary>
    Public Function ContainsValue(item As String) As Boolean
        For Each kvp In Me
            If kvp.Value.Trim.ToLower = item.Trim.ToLower Then Return True
        Next
        Return False
    End Function

#End Region

#Region " Function - To..."

    ''' <summary>
    ''' UTF-8 bytes of the full query-string form. The Byte() constructor and Add(Byte()) read such
    ''' bytes back through GetString and the query-string parser.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Dim encoding As New System.Text.UTF8Encoding
        Return encoding.GetBytes(Me.ToString)
    End Function

    ''' <summary>
    ''' Each key gets exactly one value, because the dictionary cannot hold a key twice.
    ''' </summary>
    Public Function ToNameValueCollection() As Collections.Specialized.NameValueCollection
        Dim data As New Collections.Specialized.NameValueCollection
        For Each kvp In Me
            data.Add(kvp.Key, kvp.Value)
        Next
        Return data
    End Function

    ''' <summary>
    ''' For each entry the format is passed to F with the key first and the value second, and the
    ''' pieces are concatenated in enumeration order.
    ''' </summary>
    Public Function ToHTML(Optional format As String = "<b>{0}: </b>{1}<br><br>") As String
        Try
            Dim _s As String = ""
            For Each kvp In Me
                _s &= F(format, kvp.Key, kvp.Value)
            Next
            Return _s
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    ''' <summary>
    ''' Produces one "key: value" line per entry, each ending in CRLF. For example {a: "1", b: "2"}
    ''' gives "a: 1" CRLF "b: 2" CRLF.
    ''' </summary>
    Public Function ToSlack() As String
        Try
            Dim _s As String = ""
            For Each kvp In Me
                _s &= kvp.Key & ": " & kvp.Value & vbCrLf
            Next
            Return _s
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each key becomes the name of a child element, so keys must be valid XML names. A key such as
    ''' "first name" makes the conversion to XName throw.
    ''' </summary>
    Public Function ToXML(rootElement As String) As Xml.Linq.XDocument
        Dim _doc As New Xml.Linq.XDocument
        Dim _root As New Xml.Linq.XElement(rootElement)
        _doc.Add(_root)

        For Each kvp In Me
            _root.Add(New Xml.Linq.XElement(kvp.Key, kvp.Value))
        Next

        Return _doc
    End Function

    ''' <summary>
    ''' Entries go under the child element, which is the only child of the parent root: parent &gt;
    ''' child &gt; one element per key.
    ''' </summary>
    Public Function ToXML_TwoNodes(parentRootElement As String, childRootElement As String) As Xml.Linq.XDocument
        Dim _doc As New Xml.Linq.XDocument
        Dim _parentRoot As New Xml.Linq.XElement(parentRootElement)
        Dim _childRoot As New Xml.Linq.XElement(childRootElement)
        _doc.Add(_parentRoot)
        _parentRoot.Add(_childRoot)

        For Each kvp In Me
            _childRoot.Add(New Xml.Linq.XElement(kvp.Key, kvp.Value))
        Next

        Return _doc
    End Function

    Public Function ToXML_TwoNodes(parentRootElement As String, childRootElement As String, childAttributeName As String, childAttributeValue As String) As Xml.Linq.XDocument
        Dim _doc As New Xml.Linq.XDocument
        Dim _parentRoot As New Xml.Linq.XElement(parentRootElement)
        Dim _childRoot As New Xml.Linq.XElement(childRootElement)
        _doc.Add(_parentRoot)
        _parentRoot.Add(_childRoot)
        ' The attribute is set before the entries are added, so it appears on the child element
        ' ahead of the key elements.
        _childRoot.SetAttributeValue(childAttributeName, childAttributeValue)

        For Each kvp In Me
            _childRoot.Add(New Xml.Linq.XElement(kvp.Key, kvp.Value))
        Next

        Return _doc
    End Function

    Public Function ToXML_EmbeddedElement(rootElement As String, embeddedXml As Xml.Linq.XElement) As Xml.Linq.XDocument
        Dim _doc As New Xml.Linq.XDocument
        Dim _root As New Xml.Linq.XElement(rootElement)
        _doc.Add(_root)

        For Each kvp In Me
            _root.Add(New Xml.Linq.XElement(kvp.Key, kvp.Value))
        Next

        ' The embedded element is appended after all key elements, so it becomes the last child of
        ' the root.
        _root.Add(embeddedXml)

        Return _doc
    End Function

    Public Function ToDataView(keyColumnName As String, valueColumnName As String) As DataView
        Return New DataView(Me.ToDataTable(keyColumnName, valueColumnName))
    End Function

    ''' <summary>
    ''' Builds a two-column table with one row per entry. Both column names must differ, because
    ''' DataColumnCollection does not accept a duplicate name.
    ''' </summary>
    Public Function ToDataTable(keyColumnName As String, valueColumnName As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add(keyColumnName, GetType(String))
        dt.Columns.Add(valueColumnName, GetType(String))

        For Each kvp In Me
            dt.Rows.Add(kvp.Key, kvp.Value)
        Next

        Return dt
    End Function

    Public Function ToDataView_SingleRow() As DataView
        Return New DataView(Me.ToDataTable_SingleRow)
    End Function

    ''' <summary>
    ''' Produces the transposed shape of ToDataTable: one string column per key and a single row
    ''' holding all values. An empty dictionary gives a table with no columns and no rows.
    ''' </summary>
    Public Function ToDataTable_SingleRow() As DataTable
        Dim dt As New DataTable
        For Each kvp In Me
            dt.Columns.Add(kvp.Key, GetType(String))
            ' The row is created lazily on the first key. Later keys add a column and fill the
            ' same row 0.
            If dt.Rows.Count = 0 Then dt.Rows.Add()
            dt.Rows(0).Item(kvp.Key) = kvp.Value
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Creates a new T and uses its AdditionalParameters to collect keys that match no member, and
    ''' its ListType to choose between fields and properties.
    ''' </summary>
    Public Function ToClass(Of T As {New, IymwDictionary})() As T
        Dim destination As New T
        ToClass(destination, destination.AdditionalParameters, destination.ListType)
        Return destination
    End Function

    ''' <summary>
    ''' T needs no interface here. Unmatched keys go to the given dictionary, and they are dropped
    ''' when it is Nothing.
    ''' </summary>
    Public Function ToClass(Of T As {New})(notFoundDestination As solvodexDictionary, listType As EnumListTypes) As T
        Dim destination As New T
        ToClass(destination, notFoundDestination, listType)
        Return destination
    End Function

    Public Function ToClass(Of T As IymwDictionary)(destination As T) As T
        Return ToClass(destination, destination.AdditionalParameters, destination.ListType)
    End Function

    ''' <summary>
    ''' Writes entries onto an existing object through reflection and returns that same object. Keys
    ''' are matched to public instance members by name, ignoring case, and each value is converted
    ''' by the member's type.
    ''' </summary>
    Public Function ToClass(Of T)(destination As T, notFoundDestination As solvodexDictionary, listType As EnumListTypes) As T
        Try
            Dim t_destination = destination.GetType

            Select Case listType
                Case EnumListTypes.Fields
                    ' Before any value is applied, every serializable String field that is Nothing
                    ' is set to "", so string fields with no matching key end up empty rather than
                    ' Nothing.
                    For Each t_fi In xNonSerialized.CachedSerializableFields(t_destination).Values
                        If t_fi.GetValue(destination) Is Nothing AndAlso t_fi.FieldType Is GetType(String) Then t_fi.SetValue(destination, "")
                    Next

                    ' Lookup uses all public instance fields from the cache, not only the
                    ' serializable ones blanked above.
                    Dim fields = CachedFields(t_destination)
                    For Each kvp In Me
                        Dim t_fi As Reflection.FieldInfo = Nothing
                        fields.TryGetValue(kvp.Key, t_fi)
                        If t_fi Is Nothing Then
                            ' AddOrUpdate is used so that a key already in notFoundDestination is
                            ' overwritten instead of raising a duplicate-key error.
                            If notFoundDestination IsNot Nothing Then notFoundDestination.AddOrUpdate(kvp.Key, kvp.Value)
                        Else
                            Select Case t_fi.FieldType
                                Case GetType(Boolean) : t_fi.SetValue(destination, NzBool(kvp.Value, False))
                                Case GetType(Integer) : t_fi.SetValue(destination, NzInt(kvp.Value, 0))
                                Case GetType(Int16) : t_fi.SetValue(destination, NzShort(kvp.Value, 0))
                                Case GetType(Decimal) : t_fi.SetValue(destination, NzDec(kvp.Value, 0D))
                                Case GetType(Long) : t_fi.SetValue(destination, NzLng(kvp.Value, 0L))
                                Case GetType(Date) : t_fi.SetValue(destination, NzDate(kvp.Value, Nothing))
                                ' A List(Of Decimal) field is read as JSON. This matches
                                ' Add(Object), which writes such fields through ToJSON.
                                Case GetType(List(Of Decimal)) : t_fi.SetValue(destination, kvp.Value.DeserializeJSON(Of List(Of Decimal)))
                                Case Else
                                    If IsEnum(t_fi.FieldType) Then
                                        ' An integer string is stored as the enum's number when
                                        ' neither IsEnumAsStringDefined nor IsEnumAsIntDefined
                                        ' holds. For example "2" sets the member whose value is 2.
                                        ' Otherwise the text goes through xEnumParse.
                                        If Not t_fi.IsEnumAsStringDefined AndAlso Not t_fi.IsEnumAsIntDefined AndAlso Integer.TryParse(kvp.Value, 0) Then
                                            t_fi.SetValue(destination, NzInt(kvp.Value, 0))
                                        Else
                                            t_fi.SetValue(destination, t_fi.FieldType.xEnumParse(kvp.Value))
                                        End If
                                    ElseIf GetType(ISerializable).IsAssignableFrom(t_fi.FieldType) Then
                                        ' The field type is created with its parameterless
                                        ' constructor, and the stored string is handed to its
                                        ' Deserialize. This mirrors the Serialize call in
                                        ' Add(Object).
                                        Dim x As ISerializable = Activator.CreateInstance(t_fi.FieldType)
                                        x.Deserialize(kvp.Value)
                                        t_fi.SetValue(destination, x)
                                    Else
                                        t_fi.SetValue(destination, Nz(kvp.Value))
                                    End If
                            End Select
                        End If
                    Next
                ' The property branch follows the field branch but has no Int16, List(Of Decimal)
                ' or ISerializable cases. Those types fall through to the plain string assignment.
                Case EnumListTypes.Properties
                    For Each t_pi In xNonSerialized.CachedSerializableProperties(t_destination).Values
                        If t_pi.GetValue(destination, Nothing) Is Nothing AndAlso t_pi.PropertyType Is GetType(String) Then t_pi.SetValue(destination, "", Nothing)
                    Next

                    Dim properties = CachedProperties(t_destination)
                    For Each kvp In Me
                        Dim t_pi As Reflection.PropertyInfo = Nothing
                        properties.TryGetValue(kvp.Key, t_pi)
                        If t_pi Is Nothing Then
                            If notFoundDestination IsNot Nothing Then notFoundDestination.AddOrUpdate(kvp.Key, kvp.Value)
                        Else
                            Select Case t_pi.PropertyType
                                Case GetType(Boolean) : t_pi.SetValue(destination, NzBool(kvp.Value, False), Nothing)
                                Case GetType(Integer) : t_pi.SetValue(destination, NzInt(kvp.Value, 0), Nothing)
                                Case GetType(Decimal) : t_pi.SetValue(destination, NzDec(kvp.Value, 0D), Nothing)
                                Case GetType(Long) : t_pi.SetValue(destination, NzLng(kvp.Value, 0L), Nothing)
                                Case GetType(Date) : t_pi.SetValue(destination, NzDate(kvp.Value, Nothing), Nothing)
                                Case Else
                                    If IsEnum(t_pi.PropertyType) Then
                                        If Not t_pi.IsEnumAsStringDefined AndAlso Not t_pi.IsEnumAsIntDefined AndAlso Integer.TryParse(kvp.Value, 0) Then
                                            t_pi.SetValue(destination, NzInt(kvp.Value, 0), Nothing)
                                        Else
                                            ' Enum names are parsed ignoring case, so "red" sets
                                            ' the member named Red.
                                            t_pi.SetValue(destination, System.Enum.Parse(t_pi.PropertyType, Nz(kvp.Value), True), Nothing)
                                        End If
                                    Else
                                        t_pi.SetValue(destination, Nz(kvp.Value), Nothing)
                                    End If
                            End Select
                        End If
                    Next
                Case Else
                    ' Only Fields and Properties are supported; any other EnumListTypes value
                    ' raises NotSupportedException.
                    Throw New NotSupportedException
            End Select

            Return destination
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a JavaScript string expression and ignores the values. Keys a and b give
    ''' "'a='+a+'&amp;'+'b='+b", so each key must also be a script variable name.
    ''' </summary>
    Public Function ToParameters_JavaScript() As String
        Dim _list As New List(Of String)
        For Each kvp In Me
            _list.Add(String.Format("'{0}='+{0}", Web.HttpUtility.UrlEncode(kvp.Key)))
        Next
        Return String.Join("+'&'+", _list.ToArray)
    End Function

#End Region

#Region " Sub - Add "

    ''' <summary>
    ''' Every Add overload that loads a source ends here, so this is where duplicate keys are
    ''' handled for all of them.
    ''' </summary>
    Public Overloads Sub Add(key As String, value As String)
        Try
            MyBase.Add(key, value)
        Catch ex As Exception
            ' A repeat key is ignored when its value matches under Option Compare Text. With
            ' "Color"="Red" stored, Add("color","RED") only logs and keeps "Red", but
            ' Add("color","Blue") throws.
            If Me.ContainsKey(key) AndAlso Me(key) = value Then
                Logger.Log(String.Format("Ignoring Duplicate Key Value Pair: {0} ({1})", key, ex.Message) & key)
            ElseIf ex.Message.Contains("An item with the same key has already been added.") Then
                Logger.Log(String.Format("An item with the same key has already been added: {0}", key))
                Throw New xDuplicateKeyException(F("{0} (Key: {1})", ex.Message, key), ex)
            Else
                Throw New Exception(F("{0} (Key: {1})", ex.Message, key), ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' In VB, a Nothing value also compares equal to "", so it is skipped as well.
    ''' </summary>
    Public Function AddIfNotEmpty(key As String, value As String) As Boolean
        If value = "" Then
            Return False
        Else
            Me.Add(key, value)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Only non-zero amounts are added; for example 0.00 adds nothing and returns False.
    ''' </summary>
    Public Function AddIfNotZero(key As String, value As Decimal) As Boolean
        If value = 0 Then
            Return False
        Else
            Me.Add(key, Nz(value))
            Return True
        End If
    End Function

    ''' <summary>
    ''' Merges another dictionary entry by entry, putting keyPrefix before each key. A key that
    ''' exists with a different value stops the merge at that entry.
    ''' </summary>
    Public Overloads Function Add(source As solvodexDictionary, Optional keyPrefix As String = "") As solvodexDictionary
        For Each kvp In source
            Add(keyPrefix & kvp.Key, kvp.Value)
        Next
        Return Me
    End Function

    Public Overloads Function Add(source As String) As solvodexDictionary
        ' ParseQueryString decodes the string and groups repeated names. A name without "=" is
        ' stored under a Nothing key.
        Dim h = Web.HttpUtility.ParseQueryString(source)
        Return Add(h)
    End Function

    Public Overloads Function Add(source As Byte()) As solvodexDictionary
        Return Me.Add(source.GetString)
    End Function

    Public Overloads Function Add(source As Collections.Specialized.NameValueCollection, Optional keyPrefix As String = "") As solvodexDictionary
        Try
            For Each _key As String In source.Keys
                ' For a Nothing key (for example "flag" in "a=1&flag"), each non-empty value
                ' becomes its own key with an empty value: "flag" = "".
                If _key Is Nothing Then
                    For Each value In source.GetValues(_key)
                        If value <> "" Then Me.Add(keyPrefix & value, "")
                    Next
                ElseIf source.GetValues(_key).Length > 1 Then
                    Throw New xDuplicateKeyException(String.Format("Duplicate Keys Found: [{0}]", Nz(_key)))
                Else
                    Me.Add(keyPrefix & _key, source(_key))
                End If
            Next
        Catch ex As Exception
            ' The exception is logged and then rethrown with Throw, which keeps its original stack
            ' trace.
            Logger.LogException_LogOnly(ex)
            Throw
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' The table is read through a DataView, so the view's default row state filter decides which
    ''' rows are included.
    ''' </summary>
    Public Overloads Function Add(source As DataTable, keyColumnName As String, valueColumnName As String) As solvodexDictionary
        Return Me.Add(New DataView(source), keyColumnName, valueColumnName)
    End Function

    Public Overloads Function Add(source As DataView, keyColumnName As String, valueColumnName As String) As solvodexDictionary
        For Each dr As DataRowView In source
            Me.Add(Nz(dr(keyColumnName)), Nz(dr(valueColumnName)))
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Column names become keys, so a row adds one entry per column of its table.
    ''' </summary>
    Public Overloads Function Add(source As DataRow) As solvodexDictionary
        For Each dcm As DataColumn In source.Table.Columns
            Me.Add(dcm.ColumnName, Nz(source(dcm)))
        Next
        Return Me
    End Function

    Public Overloads Function Add(source As DataRowView) As solvodexDictionary
        Return Me.Add(source.Row)
    End Function

    ''' <summary>
    ''' Expects an enum type. Each numeric value becomes a key and its member name becomes the
    ''' value, for example Red = 1 gives "1" = "Red".
    ''' </summary>
    Public Overloads Function Add(source As Type) As solvodexDictionary
        For Each value As Integer In System.Enum.GetValues(source)
            Me.Add(Nz(value), System.Enum.GetName(source, value))
        Next
        Return Me
    End Function

    Public Overloads Function Add(data As KeyValuePair(Of String, String)) As solvodexDictionary
        Me.Add(data.Key, data.Value)
        Return Me
    End Function

    ''' <summary>
    ''' Each session entry is added under its key with keyPrefix in front.
    ''' </summary>
    Public Overloads Function Add(source As Web.HttpSessionStateBase, Optional keyPrefix As String = "") As solvodexDictionary
        For Each k As String In source.Keys
            Me.Add(keyPrefix & k, Nz(source(k)))
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Flattens an object into entries, the reverse of ToClass. Simple members become one key each,
    ''' nested objects are added recursively, and an unsupported member type aborts the whole call
    ''' with an exception.
    ''' </summary>
    Public Overloads Function Add(source As Object, listType As EnumListTypes, Optional keyPrefix As String = "") As solvodexDictionary
        Try
            Select Case listType
                Case EnumListTypes.Fields
                    For Each t_fi In xNonSerialized.CachedSerializableFields(source.GetType).Values
                        Dim value As Object = t_fi.GetValue(source)

                        Select Case t_fi.FieldType
                            ' These simple types are stored as text under prefix plus field name,
                            ' and a Nothing value becomes "".
                            Case GetType(Boolean), GetType(Integer), GetType(Decimal), GetType(Int16), GetType(String), GetType(Long), GetType(Object), GetType(Date)
                                Me.Add(keyPrefix & t_fi.Name, Nz(value, ""))
                            Case GetType(solvodexDictionary)
                                ' A nested solvodexDictionary is merged with the same keyPrefix,
                                ' so its keys do not include the field name.
                                If value IsNot Nothing Then Me.Add(CType(value, solvodexDictionary), keyPrefix)
                            Case GetType(List(Of Decimal))
                                Me.Add(keyPrefix & t_fi.Name, CType(value, List(Of Decimal)).ToJSON)
                            Case Else
                                Select Case t_fi.FieldType.BaseType
                                    ' Delegate-typed fields, such as event backing fields, are
                                    ' skipped without adding a key.
                                    Case GetType(MulticastDelegate)
                                    Case GetType([Enum])
                                        ' The enum is written by name only when
                                        ' IsEnumAsStringDefined holds and its value is non-zero. A
                                        ' zero value falls to the integer branch, and if neither
                                        ' check holds no key is written.
                                        If t_fi.IsEnumAsStringDefined AndAlso CInt(value) Then
                                            Me.Add(keyPrefix & t_fi.Name, Nz(value, ""))
                                        ElseIf t_fi.IsEnumAsIntDefined Then
                                            Me.Add(keyPrefix & t_fi.Name, Nz(CInt(value), ""))
                                        End If
                                    Case Else
                                        If GetType(IymwDictionary).IsAssignableFrom(t_fi.FieldType) Then
                                            Dim d = CType(value, IymwDictionary)
                                            ' Nested IymwDictionary members are flattened with the
                                            ' field name and a dot as prefix, for example
                                            ' "Address.City". The outer keyPrefix is not included.
                                            If d IsNot Nothing Then Me.Add(d, d.ListType, t_fi.Name & ".")
                                        ElseIf GetType(ISerializable).IsAssignableFrom(t_fi.FieldType) Then
                                            ' A Nothing value is stored as "". Otherwise the
                                            ' member's own Serialize output is stored, which
                                            ' ToClass reads back through Deserialize.
                                            Me.Add(keyPrefix & t_fi.Name, If(value Is Nothing, "", CType(value, ISerializable).Serialize))
                                        Else
                                            Throw New Exception(F("Unknown Field: {0}{CR}Type: {1} (Dictionary)", t_fi.Name, t_fi.FieldType.Name.ToString))
                                        End If
                                End Select
                        End Select
                    Next
                Case EnumListTypes.Properties
                    For Each t_pi In xNonSerialized.CachedSerializableProperties(source.GetType).Values
                        Dim value As Object = t_pi.GetValue(source, Nothing)
                        Select Case t_pi.PropertyType
                            Case GetType(Boolean), GetType(Integer), GetType(Decimal), GetType(String), GetType(Long), GetType(Object), GetType(Date)
                                Me.Add(keyPrefix & t_pi.Name, Nz(value, ""))
                            Case GetType(solvodexDictionary)
                                If value IsNot Nothing Then Me.Add(CType(value, solvodexDictionary), keyPrefix)
                            Case Else
                                Select Case t_pi.PropertyType.BaseType
                                    Case GetType(MulticastDelegate)
                                    Case GetType([Enum])
                                        If t_pi.IsEnumAsStringDefined AndAlso CInt(value) Then
                                            Me.Add(keyPrefix & t_pi.Name, Nz(value, ""))
                                        ElseIf t_pi.IsEnumAsIntDefined Then
                                            Me.Add(keyPrefix & t_pi.Name, Nz(CInt(value), ""))
                                        End If
                                    Case Else
                                        If GetType(IymwDictionary).IsAssignableFrom(t_pi.PropertyType) Then
                                            Dim d = CType(value, IymwDictionary)
                                            If d IsNot Nothing Then Me.Add(d, d.ListType, t_pi.Name & ".")
                                        Else
                                            ' The case expressions are checked in order, and a
                                            ' matching case with no body skips the property.
                                            Select Case True
                                                ' Generic collections, DataRelationCollection and
                                                ' the type names listed below are skipped without
                                                ' error. Only the solvodex wrapper types are
                                                ' written.
                                                Case t_pi.PropertyType().FullName().StartsWith("System.Collections.Generic")
                                                Case t_pi.PropertyType().FullName().StartsWith("System.Data.DataRelationCollection")
                                                Case Else
                                                    Select Case t_pi.PropertyType.Name.ToString
                                                        Case "solvodexObject", "solvodexBoolean", "solvodexString", "solvodexInteger", "solvodexDecimal"
                                                            Me.Add(keyPrefix & t_pi.Name, Nz(value, ""))
                                                        ' These type names are skipped on purpose; any type
                                                        ' name not listed above raises the error below.
                                                        Case "clsPrimaryKey", "clsBase", "clsBase_List", "KVP_Value_List", "clsBase_LowLevel", "solvodexSQL_LowLevel", "List`1", "solvodexSQL", "IAwsEncryptionClient"
                                                        Case Else
                                                            Throw New Exception(F("Unknown Property: {0}{CR}Type: {1} (Dictionary)", t_pi.Name, t_pi.PropertyType.Name.ToString))
                                                    End Select
                                            End Select
                                        End If
                                End Select
                        End Select
                    Next
                Case Else
                    Throw New NotSupportedException
            End Select
            Return Me
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each string is used as both key and value. Repeats, including ones that differ only in case,
    ''' are ignored through the duplicate rule in Add(key, value).
    ''' </summary>
    Public Overloads Function Add(source As List(Of String)) As solvodexDictionary
        For Each s In source
            Add(s, s)
        Next
        Return Me
    End Function

    ''' <summary>
    ''' With updateOnlyIfEmpty, an existing value is replaced only when it compares equal to "",
    ''' which includes Nothing. A missing key is always added.
    ''' </summary>
    Public Sub AddOrUpdate(checkKey As String, value As String, Optional updateOnlyIfEmpty As Boolean = False)
        If ContainsKey(checkKey) Then
            If updateOnlyIfEmpty Then
                If Me(checkKey) = "" Then Me(checkKey) = value
            Else
                Me(checkKey) = value
            End If
        Else
            Me.Add(checkKey, value)
        End If
    End Sub

#End Region

#Region " Sub - Remove "

    ''' <summary>
    ''' Checks for the key first, so a missing key is a no-op.
    ''' </summary>
    Public Shadows Sub RemoveIfExists(key As String)
        If ContainsKey(key) Then
            Me.Remove(key)
        End If
    End Sub

#End Region

#Region " Try Get Value "

    Public Function TryGetValue(key As String) As String
        ' When the key is missing, MyBase.TryGetValue resets _value to Nothing, so the ""
        ' initializer never survives a miss. The result is whatever Nz returns.
        Dim _value = ""
        MyBase.TryGetValue(key, _value)
        Return Nz(_value)
    End Function

    Public Function TryGetValue_Trim(key As String) As String
        Return TryGetValue(key).Trim
    End Function

    Public Function TryGetValue_Trim(ParamArray keys() As String) As String
        Return TryGetValue(keys).Trim
    End Function

    ''' <summary>
    ''' Keys are tried in order and the first one present wins. For example ("id", "ID2") with only
    ''' "ID2" stored returns that value, and each miss resets _value to Nothing.
    ''' </summary>
    Public Function TryGetValue(ParamArray keys() As String) As String
        Dim _value = ""
        If keys IsNot Nothing Then
            For Each key In keys
                If MyBase.TryGetValue(key, _value) Then Exit For
            Next
        End If
        Return Nz(_value)
    End Function

#End Region

    ''' <summary>
    ''' Only suppresses finalization; no resource is released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Holds one name-to-FieldInfo map per type for the life of the process. Names are matched
    ''' ignoring case, and only public instance fields are included.
    ''' </summary>
    Public Shared Function CachedFields(objectType As System.Type) As Dictionary(Of String, System.Reflection.FieldInfo)
        Static _cached_Fields As New ConcurrentDictionary(Of Type, Dictionary(Of String, Reflection.FieldInfo))
        Dim _result As Dictionary(Of String, System.Reflection.FieldInfo)

        Dim t_fields As Dictionary(Of String, System.Reflection.FieldInfo) = Nothing
        If _cached_Fields.TryGetValue(objectType, t_fields) Then
            _result = t_fields
        Else
            Dim fields = objectType.GetFields(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
            t_fields = fields.ToDictionary(Function(x) x.Name, Function(x) x, StringComparer.OrdinalIgnoreCase)
            ' If two threads build the same type at once, TryAdd keeps the first map and the other
            ' thread returns its own equivalent copy.
            _cached_Fields.TryAdd(objectType, t_fields)
            _result = t_fields
        End If

        Return _result
    End Function

    ''' <summary>
    ''' Same per-type cache as CachedFields, but for public instance properties.
    ''' </summary>
    Public Shared Function CachedProperties(objectType As System.Type) As Dictionary(Of String, System.Reflection.PropertyInfo)
        Static _cached_Properties As New ConcurrentDictionary(Of Type, Dictionary(Of String, Reflection.PropertyInfo))
        Dim _result As Dictionary(Of String, System.Reflection.PropertyInfo)

        Dim t_properties As Dictionary(Of String, System.Reflection.PropertyInfo) = Nothing
        If _cached_Properties.TryGetValue(objectType, t_properties) Then
            _result = t_properties
        Else
            Dim properties = objectType.GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
            t_properties = properties.ToDictionary(Function(x) x.Name, Function(x) x, StringComparer.OrdinalIgnoreCase)
            _cached_Properties.TryAdd(objectType, t_properties)
            _result = t_properties
        End If

        Return _result
    End Function

    ''' <summary>
    ''' Chooses whether Add(Object) and ToClass work on an object's fields or on its properties.
    ''' </summary>
    Public Enum EnumListTypes
        Fields = 0
        Properties = 1
    End Enum

End Class
