Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Reflection
Imports System.Windows.Media
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml

Namespace Abstracts
    ''' <summary>
    ''' This class provides XML serialization for all derived types with functional
    ''' implementations of the Save() and Load() methods
    ''' In version 1.0, can be used to write to and read from XML files
    ''' </summary>
    <Serializable()> Public Class SuperBaseAbstract : Implements INotifyPropertyChanged

        Private _DataOwnerKey As String
        ''' <summary>
        ''' Specifies the owner of the object that originally created it.
        ''' </summary>
        <Display(AutoGenerateField:=False, Description:="Specifies the owner of the object that originally created it."), Bindable(False)> Property DataOwnerKey As String
            Get
                Return _DataOwnerKey
            End Get
            Set(value As String)
                _DataOwnerKey = value
            End Set
        End Property

        <NonSerialized()> Private _Errors As New Errors
        <Display(AutoGenerateField:=False), Bindable(False)> Public Property Errors As Errors
            Get
                If _Errors Is Nothing Then _Errors = New Errors
                Return _Errors
            End Get
            Set(value As Errors)
                _Errors = value
            End Set
        End Property

        Public Sub SaveToByKey(e As XElement, key As String)
            SaveToByKey(e, key, Save)
        End Sub

        Public Sub SaveToByKey(e As XElement, key As String, data As XElement)
            ' The wrapper element is named by key and holds the saved object as its first child,
            ' which is where LoadByKey and CreateObjectInstance(Key, e) read it back.
            Dim key2 As XElement = CreateNew(key)
            key2.Add(data)
            e.Add(key2)
        End Sub

        Private Shared ReadOnly Property AllBindings As BindingFlags
            Get
                Return BindingFlags.IgnoreCase Or
                  BindingFlags.Instance Or
                  BindingFlags.Static Or
                  BindingFlags.Public Or
                  BindingFlags.NonPublic Or
                  BindingFlags.FlattenHierarchy
            End Get
        End Property

        ''' <summary>
        ''' A method that implements if required its own application of business rules
        ''' </summary>
        Overridable Sub ApplyRules()

        End Sub

        ''' <summary>
        ''' A method that notifies UIs of a change associated with the property name passed in
        ''' UIs will only bind to objects and properties that actually have implemented this method when it is raised by the set method
        ''' if no property notification is raised, the UI will not detect that a change has actually occured
        ''' </summary>
        ''' <param name="propertyName"></param>
        Overridable Sub NotifyChange(propertyName As String)
            Try
                If _SupressNotifyChange = False Then
                    ' Exceptions from handlers are swallowed. Handlers after a failing one are not
                    ' called, but the caller continues.
                    RaiseEvent PropertyChanged(Me,
                                               New System.ComponentModel.PropertyChangedEventArgs(propertyName))
                End If
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' A method that notifies UIs of a change without a specific property name
        ''' UIs will only bind to objects and properties that actually have implemented this method when it is raised by the set method
        ''' if no property notification is raised, the UI will not detect that a change has actually occured
        ''' </summary>
        Overridable Sub NotifyChange()
            Try
                If _SupressNotifyChange = False Then
                    ' The event carries the property name "NONE".
                    RaiseEvent PropertyChanged(Me,
                                                   New System.ComponentModel.PropertyChangedEventArgs("NONE"))
                End If
            Catch

            End Try

        End Sub


        Private _SupressNotifyChange As Boolean 'supresses notification of bindings in the presentation layer

        ''' <summary>
        ''' Supresses notification of property changes when set methods are invoked
        ''' This will cause the UI to ignore changes on a MVVM bound object
        ''' </summary>
        Sub SupressNotifyChange()
            ' The flag is not counted, so one ResumeNotifyChange undoes any number of
            ' SupressNotifyChange calls. SetProperty also checks it through NotifyChange.
            _SupressNotifyChange = True
        End Sub

        ''' <summary>
        ''' Resumes notifying of property changes when set methods are invoked
        ''' The UI will now detect changes on a MVVM bound object
        ''' </summary>
        Sub ResumeNotifyChange()
            _SupressNotifyChange = False
        End Sub


        ''' <summary>
        ''' Implementing copy based on the save and load xml functions provided in this class which are virtual
        ''' This should work for the vast majority of applications
        ''' Start by requiring that all objects derived from this class have standard constructors that take no parameters
        ''' Even better: Require that classes have a real copy constructor
        ''' </summary>
        ''' <param name="e"></param>
        Sub CopyFrom(e As SuperBaseAbstract)
            ' Only properties present as attributes in e's XML are written, and they go through
            ' this object's Load override, so both types must share the same XML layout.
            Load(e.Save)
        End Sub

        ''' <summary>
        ''' Returns a list of names of proiperties that can be used bu default to represend the object in the UI
        ''' </summary>
        Overridable Function GetDefaultColumns() As List(Of String)
            Dim m As Dictionary(Of String, String) = GetMembersAndDisplay()
            GetDefaultColumns = New List(Of String)
            For Each s As String In m.Keys
                GetDefaultColumns.Add(s)
            Next
            m = Nothing
        End Function

        ''' <summary>
        ''' This is a virtual method that will be overriden for specific classes derived from this class
        ''' </summary>
        Overridable Function IsValid() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' A method that returns a PropertyInfo object associated with the MemberName found in this object
        ''' </summary>
        ''' <param name="MemberName"></param>
        Function GetPropertyInfo(MemberName As String) As PropertyInfo
            Return GetPropertyInfo(Me, MemberName)
        End Function

        ''' <summary>
        ''' A method that returns a PropertyInfo object associated with the MemberName found in the object passed in
        ''' </summary>
        ''' <param name="o"></param>
        ''' <param name="MemberName"></param>
        Function GetPropertyInfo(o As Object, MemberName As String) As PropertyInfo
            ' The lookup is case-insensitive and covers public instance properties only. Two
            ' properties that differ only in case, or a shadowed property, cause an
            ' AmbiguousMatchException.
            Return o.GetType().GetProperty(MemberName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)
        End Function


        Shared Function CreateObjectInstanceFromMappedAssemblyReference(Key As String, e As XElement) As Object
            Dim o As SuperBaseAbstract = Nothing
            If e.Element(Key) IsNot Nothing Then
                ' The object's element must be the first node under the key element. Both mapping
                ' attributes must be present for the object to be created.
                Dim cn As XElement = e.Element(Key).FirstNode
                If cn.Attribute("MappedAssemblyReferenceDLL") IsNot Nothing Then
                    o = CreateObjectInstance(cn.Attribute("MappedAssemblyReferenceDLL").Value, cn.Attribute("MappedAssemblyReferenceTypeName").Value)
                    If o IsNot Nothing Then
                        o.Load(cn)
                    End If
                End If
                cn = Nothing
            End If
            Return o
        End Function

        Shared Function CreateObjectInstance(Key As String, e As XElement) As Object
            Dim o As SuperBaseAbstract = Nothing
            If e.Element(Key) IsNot Nothing Then
                ' The first node under the key element must be the saved object's element; a
                ' leading comment or text node makes the cast fail.
                o = CreateObjectInstance(CType(e.Element(Key).FirstNode, XElement).Name.LocalName)
                If o IsNot Nothing Then
                    o.Load(e.Element(Key).FirstNode)
                End If
            End If
            Return o
        End Function

        Shared Function CreateObjectInstance(DLLName As String, TypeName As String) As Object
            ' Assemblies already loaded into the AppDomain are searched, matched by module file
            ' name; a script add-in's source file (see MappedAssemblyReferenceDLL) is compiled, once.
            ' A DLL that is not loaded gives a null reference.
            Dim found = AppDomain.CurrentDomain.GetAssemblies().Where(Function(a) a.ManifestModule.Name = DLLName).FirstOrDefault()
            If found Is Nothing AndAlso IO.File.Exists(DLLName) Then found = Scripting.ScriptingHelper.LoadAssemblyFromFile(DLLName).Data
            Return found.CreateInstance(TypeName)
        End Function

        ''' <summary>
        ''' Based on the value of the string passed in, this function creates an instance of the type of the string passed in
        ''' </summary>
        ''' <param name="e"></param>
        ''' <returns>An object that is an instance of the type passed in by string</returns>
        Shared Function CreateObjectInstance(e As String) As Object

            ' Any type name containing this text is rewritten before the lookup.
            If e.Contains("garleDor_Trading") Then
                e = e.Replace("garleDor_Trading", "garleDor")
            End If

            ' The executing assembly is searched first, then the entry assembly, then the calling
            ' assembly.
            If (Assembly.GetExecutingAssembly().GetType(e, False) IsNot Nothing) Then
                Return Assembly.GetExecutingAssembly().CreateInstance(e)
            ElseIf (Assembly.GetEntryAssembly().GetType(e, False) IsNot Nothing) Then
                Return Assembly.GetEntryAssembly().CreateInstance(e)
            Else
                Return Assembly.GetCallingAssembly().CreateInstance(e)
            End If
        End Function


        ''' <summary>
        ''' This provides a way to implement copy functions automatically on classes derived from this class
        ''' It takes two requirements:
        ''' 1. The XML serialization functions in this class must be functional
        ''' 2. All classes derived from this class must have default constructors
        ''' </summary>
        Function Clone() As Object
            ' This only builds a new instance through the public parameterless constructor; no
            ' values are copied. A type without such a constructor throws MissingMethodException.
            Return Me.GetType().Assembly.CreateInstance(Me.GetType().FullName)
        End Function

        ''' <summary>
        ''' A method that creates a new object using the derived type name
        ''' it then just populates the properties using the XML save and load methods
        ''' In addition it does not copy events only properties
        ''' </summary>
        Function CopyUsingXML() As Object
            CopyUsingXML = Clone()
            CType(CopyUsingXML, SuperBaseAbstract).Load(Save)
        End Function

        ''' <summary>A deep copy of the object with its children and lists (binary serialization; events are not copied).</summary>
        Function CopyUsingBinary() As Object
            Using m As New IO.MemoryStream
                Dim f As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                f.Serialize(m, Me)
                m.Position = 0
                Return f.Deserialize(m)
            End Using
        End Function


        ''' <summary>
        ''' Copying method that is overrideable
        ''' Returns Nothing if the object could not be copied
        ''' </summary>
        Overridable Function Copy() As Object
            Try
                ' Any failure while creating or loading the copy is reported as Nothing.
                Copy = CopyUsingXML()
            Catch
                Copy = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Returns the name of this member that can be visible to the end user
        ''' </summary>
        Function GetPropertyDisplayName(MemberName As String) As String
            Return GetPropertyDisplayName(Me, MemberName, True)
        End Function

        ''' <summary>The name shown to the user for the property p of this object.</summary>
        Function GetPropertyDisplayName(p As PropertyInfo) As String
            Return GetPropertyDisplayName(Me, p.Name, True)
        End Function

        ''' <summary>
        ''' Returns the name of this member that can be visible to the end user found the object passed in
        ''' </summary>
        ''' <param name="o"></param>
        ''' <param name="MemberName"></param>
        Function GetPropertyDisplayName(o As Object, MemberName As String, inherit As Boolean) As String
            Dim e As PropertyInfo = GetPropertyInfo(o, MemberName)
            If e Is Nothing Then Return MemberName
            Try
                Dim Name As String = MemberName
                ' A Display attribute without a Name yields Nothing, not the member name.
                If System.Attribute.IsDefined(e, GetType(DisplayAttribute)) Then
                    Name = CType(System.Attribute.GetCustomAttribute(e, GetType(DisplayAttribute)), DisplayAttribute).Name
                End If
                e = Nothing
                Return Name
            Catch
                Return MemberName
            End Try
        End Function

        Sub SetPropertyByName(o As Object, MemberName As String, Value As Object)
            Try
                Dim m As PropertyInfo = GetPropertyInfo(o, MemberName)
                If m IsNot Nothing Then
                    Me.SetProperty(o, m, Value)
                    m = Nothing
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Gets the value associated with a particular the member property with MemberName
        ''' </summary>
        ''' <param name="MemberName"></param>
        Function GetValueByName(o As Object, MemberName As String) As Object
            Try
                ' Comparing with Nothing also catches an empty name. An unknown name fails on the
                ' null PropertyInfo and returns Nothing, the same result as a property whose value
                ' is Nothing.
                If MemberName = Nothing Or o Is Nothing Then Return Nothing
                Return Me.GetPropertyInfo(o, MemberName).GetValue(o, Nothing)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Gets the value associated with a particular the member property with MemberName
        ''' </summary>
        ''' <param name="MemberName"></param>
        Function GetValueByName(MemberName As String) As Object
            Return GetValueByName(Me, MemberName)
        End Function
        ''' <summary>
        ''' A method that returns a strongly typed list of properties for this object
        ''' </summary>
        ''' <param name="s"></param>
        Function GetMembersByType(s() As String) As ObservableCollection(Of PropertyInfo)
            GetMembersByType = New ObservableCollection(Of PropertyInfo)
            For Each p As PropertyInfo In Me.GetType.GetProperties
                ' Matching uses the short type name, so a Nullable(Of Double) property, whose type
                ' name is "Nullable`1", is not returned.
                If s.Contains(p.PropertyType.Name) Then
                    GetMembersByType.Add(p)
                End If
            Next
        End Function

        ''' <summary>
        ''' A method that identifies if a property is bindable based on the bindable attribute
        ''' In simple terms, a bindable property is one that is not hidden
        ''' </summary>
        ''' <param name="p"></param>
        Function IsBindable(p As PropertyInfo) As Boolean
            If p Is Nothing Then Return False
            ' Properties without a Bindable attribute count as bindable. DataOwnerKey is marked
            ' Bindable(False), so it is left out of GetMembersAndDisplay and GetDefaultColumns but
            ' is still saved.
            If Attribute.IsDefined(p, GetType(BindableAttribute), True) Then
                Return CType(Attribute.GetCustomAttribute(p, GetType(BindableAttribute), True), BindableAttribute).Bindable
            Else
                Return True
            End If
        End Function


        ''' <summary>
        ''' A method that provides a key value pair count enumerator for members and display that are allowed to be bound
        ''' </summary>
        Function GetMembersAndDisplay() As Dictionary(Of String, String)
            GetMembersAndDisplay = New Dictionary(Of String, String)
            For Each p As PropertyInfo In Me.GetType.GetProperties
                If IsBindable(p) Then
                    GetMembersAndDisplay.Add(p.Name, GetPropertyDisplayName(p.Name))
                End If
            Next
        End Function

        Function GetNumericMembers() As ObservableCollection(Of PropertyInfo)
            Return GetMembersByType("Long,Double,Single,Int16,Int32,Int64,Integer,Decimal".Split(","))
        End Function

        Function GetBooleanMembers() As ObservableCollection(Of PropertyInfo)
            Return GetMembersByType("Boolean".Split(","))
        End Function

        Function GetEnumMembers() As ObservableCollection(Of PropertyInfo)
            GetEnumMembers = New ObservableCollection(Of PropertyInfo)
            For Each p As PropertyInfo In Me.GetType.GetProperties
                If p.PropertyType.IsEnum Then
                    GetEnumMembers.Add(p)
                End If
            Next
        End Function

        Overridable Sub LoadChildrenByValueAttribute(e As XElement)
            LoadChildrenByValueAttribute(Me, e)
        End Sub

        Overridable Sub LoadChildren(e As XElement)
            LoadChildren(Me, e)
        End Sub

        Overridable Sub LoadChildren(o As Object, e As XElement)
            If e Is Nothing Or o Is Nothing Then Exit Sub
            For Each ce As XElement In e.Elements
                ' Each child element's local name is taken as the property name and its text as
                ' the value. Unknown names and failed conversions are ignored.
                SetPropertyByName(o, ce.Name.LocalName, ce.Value)
            Next
        End Sub

        Overridable Sub LoadChildrenByValueAttribute(o As Object, e As XElement)
            If e Is Nothing Or o Is Nothing Then Exit Sub
            For Each ce As XElement In e.Elements
                ' Elements without a Value attribute are skipped.
                If ce.Attribute("Value") IsNot Nothing Then
                    SetPropertyByName(o, ce.Name.LocalName, ce.Attribute("Value").Value)
                End If
            Next
        End Sub

        Overridable Sub LoadByKey(e As XElement, Key As String)
            If e.Element(Key) IsNot Nothing Then
                Load(e.Element(Key).FirstNode)
            End If
        End Sub

        Overridable Sub Load(e As XElement)
            LoadShallow(e)
        End Sub

        Public Function LoadFromFile(Path As String) As Boolean
            Try
                ' Parse errors are swallowed inside LoadFromXMLPart, so False here only means the
                ' file could not be read.
                Me.LoadFromXMLPart(System.IO.File.ReadAllText(Path))
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function SaveToFile(Path As String) As Boolean
            Try
                ' XElement.ToString writes no XML declaration.
                System.IO.File.WriteAllText(Path, Me.Save.ToString)
                Return True
            Catch
                Return False
            End Try
        End Function

        Sub LoadFromXMLPart(e As String)
            Try
                If e Is Nothing Then
                    Exit Sub
                End If
                ' A DOCTYPE makes the parse throw, and no external resources are resolved. Any
                ' error, including a first node that is not an element, is swallowed and leaves
                ' the object unchanged.
                Dim m As XDocument = XDocument.Load(XmlReader.Create(New StringReader(e), New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}))
                Load(CType(m.FirstNode, XElement))
                m = Nothing
            Catch
            End Try
        End Sub


        Private Function epoch2date(e As Single) As Object
            Return New DateTime(1970, 1, 1, 0, 0, 0).AddMilliseconds(e)
        End Function

        Protected Overridable Sub ConvertEnum(o As Object, m As PropertyInfo, v As Object)
            Try
                ' Parsing ignores case and accepts member names, comma-separated flags or numbers.
                ' Text that fails to parse leaves the property as it was.
                m.SetValue(o, [Enum].Parse(m.PropertyType, v, True), Nothing)
            Catch

            End Try
        End Sub

        Private Sub SetProperty(o As Object, m As PropertyInfo, v As Object)
            If m.PropertyType.IsEnum Then
                ' Under late binding an empty string compares equal to Nothing, so empty text
                ' leaves the enum unchanged, as does a lone "-".
                If v <> Nothing Then
                    Try
                        If v.trim = "-" Then
                            Exit Sub
                        End If
                        ConvertEnum(o, m, v)
                    Catch ex As Exception
                    End Try
                End If
            Else
                Select Case m.PropertyType.Name
                    Case "DateTime"
                        ' Empty text passes Nothing to SetValue without any parsing.
                        If String.IsNullOrEmpty(v) Then v = Nothing : Exit Select
                        ' The EDT and EST markers are only removed; no offset is applied for them.
                        If v.ToString.Contains("EDT") Then
                            v = v.ToString.Replace("EDT", "")
                        End If
                        If v.ToString.Contains("EST") Then
                            v = v.ToString.Replace("EST", "")
                        End If
                        Dim s As String = v
                        Dim e As Long = 0
                        ' Text that is a whole number is read as milliseconds since 1970-01-01 UTC
                        ' and converted to local time; for example, "86400000" is one day after
                        ' that start. Any other text goes through CDate, which uses the current
                        ' culture.
                        If Long.TryParse(s, e) Then
                            Dim f As New DateTime(1970, 1, 1, 0, 0, 0)
                            f = f.AddMilliseconds(CDbl(v))
                            v = f.ToLocalTime
                        Else
                            v = CDate(v)
                        End If
                    Case "Boolean"
                        v = CBool(v)
                    Case "Single"
                        v = CSng(v)
                    Case "Double"
                        v = CDbl(v)
                    Case "Integer"
                        v = CInt(v)
                    Case "Int16"
                        v = CShort(v)
                    Case "Int32"
                        v = CInt(v)
                    Case "Int64"
                        v = CLng(v)
                    Case "Long"
                        v = CLng(v)
                    Case "Decimal"
                        v = CDec(v)
                    Case "String"
                    Case "Pen"
                        v = PenFromXaml(v)
                    Case Else
                        ' Text for any other value type (Nullable, Byte, Char, Color, TimeSpan ...) goes
                        ' through the type's converter, as SaveShallow wrote it.
                        If TypeOf v Is String AndAlso m.PropertyType.IsValueType Then v = TypeDescriptor.GetConverter(m.PropertyType).ConvertFromString(v)
                End Select
                ' PropertyChanged is raised only when SetValue succeeds and notifications are not
                ' suppressed. Enum values set through ConvertEnum raise no notification.
                Try
                    m.SetValue(o, v, Nothing)
                    Me.NotifyChange(m.Name)
                Catch
                End Try
            End If
        End Sub

        Overridable Sub Load(e As XElement, o As Object)
            LoadShallow(e, o)
        End Sub

        Overridable Sub LoadShallow(e As XElement)
            LoadShallow(e, Me)
        End Sub

        Sub LoadShallow(e As XElement, o As Object)
            For Each p As PropertyInfo In o.GetType.GetProperties
                If CanReadWrite(p) Then
                    ' Conversion errors thrown by SetProperty end here, so one bad attribute skips
                    ' only its own property.
                    Try
                        ' Attribute names must match the property name's exact case. A missing
                        ' attribute leaves the property's current value in place.
                        If e.Attribute(p.Name) IsNot Nothing Then
                            SetProperty(o, p, e.Attribute(p.Name).Value)
                        End If
                    Catch
                    End Try
                End If
            Next
        End Sub


        Shared Function CreateNewXDocument() As XDocument
            Return New XDocument(New XDeclaration("1.0", "utf-8", "yes"))
        End Function


        Shared Function CreateNewXElement(s As String) As XElement
            ' The string converts implicitly to XName, so a name that is not a valid XML name
            ' throws XmlException.
            Dim e As XName = s
            Return New XElement(e)
        End Function

        Shared Function CreateNewXElement(o As Object) As XElement
            Return CreateNewXElement(o.GetType.FullName)
        End Function

        Function CreateNew(o As Object) As XElement
            Return CreateNewXElement(o.GetType.FullName)
        End Function

        Function CreateNew(s As String) As XElement
            Return CreateNewXElement(s)
        End Function

        Overridable Function Save() As XElement
            Return Save(Me, False)
        End Function

        Overridable Function Save(ExcludeEmptyValues As Boolean) As XElement
            Return Save(Me, ExcludeEmptyValues)
        End Function


        Function LoadAttribute(e As XElement, PropName As String, Optional DefaultValue As String = Nothing) As String
            Return LoadAttributeShared(e, PropName, DefaultValue)
        End Function

        Function GetXElementName() As String
            Return GetXElementName(Me)
        End Function

        Shared Function GetXElementName(o As Object) As String
            Return o.GetType.FullName
        End Function

        Shared Function LoadAttributeShared(e As XElement, PropName As String, Optional DefaultValue As String = Nothing) As String
            Try
                If e Is Nothing Then Return DefaultValue
                If PropName = Nothing Then Return DefaultValue
                If e.Attribute(PropName) IsNot Nothing Then Return e.Attribute(PropName).Value
                Return DefaultValue
            Catch
            End Try
            Return DefaultValue
        End Function

        Shared Sub SaveAttributeShared(e As XElement, PropName As String, iValue As String)
            SaveAttributeShared(e, PropName, iValue, False)
        End Sub

        Shared Sub SaveAttributeShared(e As XElement, PropName As String, iValue As String, ExcludeEmptyValues As Boolean)
            Try
                ' And binds tighter than Or, so an empty value is skipped only when
                ' ExcludeEmptyValues is True. Otherwise Nothing is written as an empty attribute.
                If e Is Nothing Or PropName = Nothing Or iValue = Nothing And ExcludeEmptyValues Then Exit Sub
                If iValue = Nothing Then iValue = ""
                ' An existing attribute is overwritten, because adding a second attribute with the
                ' same name throws.
                If e.Attribute(PropName) Is Nothing Then
                    e.Add(New XAttribute(PropName, iValue))
                Else
                    e.Attribute(PropName).Value = iValue
                End If
            Catch
            End Try
        End Sub


        Sub SaveAttribute(e As XElement, PropName As String, iValue As String)
            SaveAttributeShared(e, PropName, iValue, False)
        End Sub

        Sub SaveAttribute(e As XElement, PropName As String, iValue As String, excludemptyValues As Boolean)
            SaveAttributeShared(e, PropName, iValue, excludemptyValues)
        End Sub


        Shared Function CanReadWrite(m As PropertyInfo) As Boolean
            ' Only read/write properties of value types, String, Color or Pen are saved and
            ' loaded. Collections and child objects are skipped, which is why these methods are
            ' called shallow.
            Return m.CanWrite AndAlso m.CanRead AndAlso (m.PropertyType.IsClass = False Or m.PropertyType Is GetType(String) Or m.PropertyType.FullName = "System.Windows.Media.Color" Or m.PropertyType.FullName = "System.Windows.Media.Pen")
        End Function

        Overridable Function Save(o As Object) As XElement
            Return SaveShallow(o)
        End Function

        Overridable Function Save(o As Object, ExcludeEmptyValues As Boolean) As XElement
            Return SaveShallow(o, ExcludeEmptyValues)
        End Function

        Overridable Function SaveShallow(o As Object) As XElement
            Return SaveShallow(o, False)
        End Function

        Function SaveShallow() As XElement
            Return SaveShallow(Me, False)
        End Function

        Overridable Function SaveShallow(ExcludeEmptyValues As Boolean) As XElement
            Return SaveShallow(Me, ExcludeEmptyValues)
        End Function

        Function SaveShallow(o As Object, ExcludeEmptyValues As Boolean) As XElement
            ' The element is named after the object's full type name. CreateObjectInstance(Key, e)
            ' rebuilds the object from that local name, so renaming or moving a saved type stops
            ' existing XML from loading.
            SaveShallow = CreateNew(GetXElementName(o))
            Dim m As Object
            For Each p As PropertyInfo In o.GetType.GetProperties
                If CanReadWrite(p) Then
                    Try
                        ' Enums are stored as their number, so a member with value 2 is written as
                        ' "2". Enum.Parse in ConvertEnum accepts numeric text, so the value loads
                        ' back.
                        If p.PropertyType.IsEnum Then
                            m = CInt(p.GetValue(o, Nothing))
                        Else
                            m = p.GetValue(o, Nothing)
                        End If
                        ' A value that is not IConvertible, such as a Color ("#FF0000FF"), TimeSpan or
                        ' Guid, is written by its type converter; SetProperty reads it back through it.
                        ' A Pen, which has no converter, is written as XAML.
                        If m IsNot Nothing AndAlso TypeOf m IsNot IConvertible AndAlso TypeDescriptor.GetConverter(m).CanConvertFrom(GetType(String)) Then m = TypeDescriptor.GetConverter(m).ConvertToString(m)
                        If m IsNot Nothing AndAlso p.PropertyType.FullName = "System.Windows.Media.Pen" Then m = PenToXaml(m)
                        ' The value is converted to text as it is passed to the String parameter.
                        ' An exception for one property is swallowed and only that attribute is
                        ' left out.
                        SaveAttribute(SaveShallow, p.Name, m, ExcludeEmptyValues)
                    Catch
                    End Try
                End If
            Next
            m = Nothing
        End Function

        ' WPF's types are named only inside these two, so the methods that call them also load where
        ' WPF is missing (the tests under Mono). Only the Brush and Thickness attributes, all the pen
        ' editor sets, are read back: XamlReader would build any object an imported file names.
        Private Shared Function PenToXaml(pen As Object) As String
            Return System.Windows.Markup.XamlWriter.Save(pen)
        End Function

        Private Shared Function PenFromXaml(xaml As String) As Object
            Dim e As XElement = XElement.Parse(xaml)
            Return New System.Windows.Media.Pen(New System.Windows.Media.BrushConverter().ConvertFromInvariantString(e.Attribute("Brush").Value), XmlConvert.ToDouble(e.Attribute("Thickness").Value))
        End Function

        <NonSerialized()> Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    End Class

End Namespace
