Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Drawing.Design
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports TelroVik.Xml

Namespace TelroVik.Configuration

    #Region "Option"
    Public Class [Option]
        Implements ICloneable

        #Region "Constants"
        Public Const XmlTagName As String = "option"
        Public Const XmlNameAttribute As String = "name"
        Public Const XmlValueAttribute As String = "value"
        #End Region

        #Region "Shared functions"
        Private Shared Function BytesToString(Bytes As Byte()) As String
            'Convert byte() to string
            Dim Builder As New StringBuilder

            For Index As Integer = 0 To (Bytes.Length - 1)
                Builder.Append(ChrW(Bytes(Index)))
            Next

            'Done
            Return Builder.ToString
        End Function

        Private Shared Function StringToBytes([String] As String) As Byte()
            'Convert string to byte()
            Dim Bytes(0 To ([String].Length - 1)) As Byte

            For Index As Integer = 0 To ([String].Length - 1)
                Bytes(Index) = CByte(AscW([String].Chars(Index)) And &HFF)
            Next

            'Done
            Return Bytes
        End Function

        Private Shared Function EncryptValue(Value As String, Key As String) As String
            If ((Key IsNot Nothing) AndAlso (Value IsNot Nothing)) AndAlso (Value <> String.Empty) Then
                'Key and value are given, encrypt the string value
                'Initialize cryptography components
                Dim RijndaelManaged As New RijndaelManaged
                RijndaelManaged.BlockSize = 256
                Dim Encryptor As ICryptoTransform = RijndaelManaged.CreateEncryptor(New MD5CryptoServiceProvider().ComputeHash(StringToBytes(Key)), New SHA256Managed().ComputeHash(StringToBytes(Key)))

                'Convert string to encrypted string
                Value = CryptoValue(Value, Encryptor)

                'Cleanup cryptography components and done
                RijndaelManaged.Clear()
                Return Value
            End If

            'No key or value is given, return raw value
            Return Value
        End Function

        Private Shared Function DecryptValue(Value As String, Key As String) As String
            If ((Key IsNot Nothing) AndAlso (Value IsNot Nothing)) AndAlso (Value <> String.Empty) Then
                'Key and value are given, decrypt the string value

                'Initialize cryptography components
                '(Corresponds to encryption phase except this obviously decrypts)
                Dim RijndaelManaged As New RijndaelManaged
                RijndaelManaged.BlockSize = 256
                Dim Decryptor As ICryptoTransform = RijndaelManaged.CreateDecryptor(New MD5CryptoServiceProvider().ComputeHash(StringToBytes(Key)), New SHA256Managed().ComputeHash(StringToBytes(Key)))

                'Convert encrypted string to decrypted string
                Value = CryptoValue(Value, Decryptor)

                'Cleanup cryptography components and done
                RijndaelManaged.Clear()
                Return Value
            End If

            'No key or value is given, return raw value
            Return Value
        End Function

        Private Shared Function CryptoValue(Value As String, Transformer As ICryptoTransform) As String
            'Conducts encryption/decryption

            'Initialize cryptographic tools used --------------------------------------------------
            Dim Result As String

            'Stores our processed string
            Dim RawStream As New MemoryStream

            'The stream of data we'll be working with
            Dim CryptoStream As New CryptoStream(RawStream, Transformer, CryptoStreamMode.Write)

            'Our stream of data per say
            '--------------------------------------------------------------------------------------

            'Convert to result -------------------------------------------------------------------------
            Dim ValueBytes As Byte() = StringToBytes(Value)
            CryptoStream.Write(ValueBytes, 0, ValueBytes.Length)
            CryptoStream.FlushFinalBlock()
            Result = BytesToString(RawStream.ToArray)
            '-------------------------------------------------------------------------------------------

            'Cleanup crypto tools
            CryptoStream.Clear()
            CryptoStream.Close()
            RawStream.Close()
            '--------------------

            Return Result
        End Function

        Private Shared Function DerivesFrom(T As Type, BaseType As Type) As Boolean
            'Determines if type T is derived from the type BaseType

            'Check for null
            If (T Is Nothing) Then
                'If type T is null, then it derives from any type
                Return True
            End If

            'Check against every forebearer of type T to see if its base type is BaseType
            While (T IsNot Nothing)
                'If the base type is BaseType, then T derives from BaseType
                If (T.BaseType Is BaseType) Then
                    'Done
                    Return True
                End If

                'Go to the next forebearer
                T = T.BaseType
            End While

            'Done
            Return False
        End Function
        #End Region

        #Region "Initialization fields"
        Private _Initialized As Boolean = False 'This Option's initialization state
        Private _ValueType As Type = GetType(String)
        Private _Name As String = String.Empty
        Private _DefaultValue As Object = String.Empty 'Default option value
        Private _Description As String = Nothing
        Private _Category As String = Nothing
        Private _Hidden As Boolean = True
        Private _ReadOnly As Boolean = True
        Private _Editor As Type = Nothing
        Private _Converter As Type = Nothing
        Private _EncryptKey As String = Nothing
        Private _Parent As OptionSet = Nothing
        #End Region

        #Region "Constructor"
        Public Sub New(ByVal Name As String)
            'Initialize
            _Name = Name
            _TemporaryValues = New Dictionary(Of Integer, Object)
            _PermanentValues = New Dictionary(Of Integer, Object)
        End Sub

        Public Sub New(ByVal Tag As XmlTag)
            Me.New(Tag, 0)
        End Sub

        Public Sub New(ByVal Tag As XmlTag, ByVal ValueIndex As Integer)
            _TemporaryValues = New Dictionary(Of Integer, Object)
            _PermanentValues = New Dictionary(Of Integer, Object)
            Load(Tag, ValueIndex)
        End Sub

        Public Sub Initialize(ByVal Initializer As OptionInitializer)
            'Initialize this option
            Initialize(Initializer.ValueType, Initializer.DefaultValue, Initializer.Description, Initializer.Category, Initializer.Hidden, Initializer.[ReadOnly], Initializer.EncryptKey, Initializer.Editor, Initializer.Converter)

            'Initialize the values of this option
            InitializeValues(Initializer.ValueIndices)
        End Sub

        Private Sub Initialize(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, Editor As Type, Converter As Type)
            'Initializes the option's initializable metadata
            'Done after construction via Initialize() method

            'Verify initialization fields
            'Does DefaultValue's type match ValueType?
            If (DefaultValue.GetType IsNot ValueType) Then
                Throw New ArgumentException("The given default value's type '" & DefaultValue.GetType.Name & "' does not match the given value type '" & ValueType.Name & "'.")
            End If

            If (Not DerivesFrom(Editor, GetType(UITypeEditor))) Then
                Throw New ArgumentException("The given editor type '" & Editor.Name & "' is not derived from UITypeEditor.")
            End If

            If (Not DerivesFrom(Converter, GetType(TypeConverter))) Then
                Throw New ArgumentException("The given converter type '" & Converter.Name & "' is not derived from TypeConverter.")
            End If

            'Does given converter convert from string to value type?
            Dim Con As TypeConverter = If((Converter Is Nothing), TypeDescriptor.GetConverter(ValueType), TryCast(Converter.GetConstructor(Type.EmptyTypes).Invoke(Nothing), TypeConverter))

            If (Not Con.CanConvertFrom(GetType(String))) Then
                Throw New ArgumentException("Unable to convert the current values of type '" & GetType(String).Name & "' to the given type '" & ValueType.Name & "' using a converter of type '" & Con.GetType.Name & "'.")
            End If

            'If all checks out, initialize the Option's metadata
            _ValueType = ValueType
            _DefaultValue = DefaultValue
            _Description = Description
            _Category = Category
            _Hidden = Hidden
            _ReadOnly = [ReadOnly]
            _Editor = Editor
            _Converter = Converter
            _EncryptKey = EncryptKey

            'Convert permanent values from string to ValueType
            For Each Value As KeyValuePair(Of Integer, Object) In _PermanentValues
                Me(Value.Key) = Con.ConvertFrom(DecryptValue(TryCast(Value.Value, String), _EncryptKey))
            Next

            'Merge values (needed after init from XML)
            ApplyNewValues(False)

            'Finally, mark as initialized
            _Initialized = True
        End Sub

        Private Sub InitializeValues(ParamArray ValueIndices As Integer())
            If (Not Initialized) Then
                Throw New InvalidOperationException("Unable to initialize an Option's values before the Option itself has been initialized with Initialize().")
            End If

            'Sort given indices from least to greatest
            Dim SortedIndices As New List(Of Integer)(ValueIndices)
            SortedIndices.Sort()
            Dim Raising As Object = DefaultValue

            'Iterate through indices from highest to lowest
            For I As Integer = (SortedIndices.Count - 1) To 0 Step -1
                Dim CurrentIndex As Integer = SortedIndices(I)

                'If there is no current value at the current index, set it as the value we were raising from last iteration
                If (Not HasValueAtIndex(CurrentIndex)) Then
                    'Raising (the value set below) is the value that was set at the previous (higher) index on the last iteration
                    'This way, if indices 0-2 are set and 3 is empty, but 4 is set, index 3 takes the value of the previous (higher) index 4
                    'Based on the default values
                    Me(CurrentIndex) = Raising
                End If

                'Set Raising to the value at the current index so it can be used for the next iteration (lower index)
                Raising = GetTemporaryValue(CurrentIndex)
            Next

            'Applies the given values to option values
            ApplyNewValues()
        End Sub

        Public Sub Uninitialize()
            Dim Converter As TypeConverter = CreateConverter()

            'Revert metadata to defaults
            _ValueType = GetType(String)
            _Description = Nothing
            _Category = Nothing
            _Hidden = True
            _ReadOnly = True
            _Editor = Nothing
            _Converter = Nothing

            'Convert values back to string, encrypted as they are loaded, for Initialize decrypts them
            _DefaultValue = Converter.ConvertTo(_DefaultValue, GetType(String))

            For Each PermanentValue In _PermanentValues
                Me(PermanentValue.Key) = EncryptValue(Converter.ConvertTo(PermanentValue.Value, GetType(String)), _EncryptKey)
            Next
            _EncryptKey = Nothing

            'Apply values and disable initialized flag
            ApplyNewValues()
            _Initialized = False
        End Sub

#End Region

        #Region "Initialization properties"
        Public ReadOnly Property Initialized As Boolean
            Get
                Return _Initialized
            End Get
        End Property
#End Region

        #Region "Permanent values"
        Private _PermanentValues As Dictionary(Of Integer, Object)
#End Region

        #Region "Temporary values"
        Private _LowestValueIndex As Integer = Integer.MaxValue 'The lowest index value set on this Option
        Private _TemporaryValues As Dictionary(Of Integer, Object) 'The values of this Option which are not bound to Me.Parent.ApplySettings --- see PermanentValue() for more info

        Default Public Property Item(ValueIndex As Integer) As Object
            Get
                If (_PermanentValues.ContainsKey(ValueIndex)) Then
                    Return _PermanentValues(ValueIndex)
                End If

                Return Nothing
            End Get
            Set(value As Object)
                'Type check: If an initialized Option is set, its current values will be of type _ValueType, so the given value is type checked
                'If an uninitialized Option is set, its _ValueType is String while its current temporary and permanent values are Strings from the XML
                '...so the given value, also a String (hopefully), would pass this type check
                If (_ValueType IsNot Nothing) AndAlso (Not _ValueType.IsAssignableFrom(value.GetType)) Then
                    Throw New ArgumentException("Given value '" & value.ToString & "' is not compatible with the Option's value type of '" & _ValueType.ToString & "'.")
                End If

                'If no current entries exist, initialize it
                If (Not _TemporaryValues.ContainsKey(ValueIndex)) Then
                    'Setup blank value
                    _TemporaryValues.Add(ValueIndex, Nothing)
                    _PermanentValues.Add(ValueIndex, Nothing)

                    'If this is our lowest ValueIndex so far, set _LowestValueIndex as such
                    If (ValueIndex < _LowestValueIndex) Then
                        _LowestValueIndex = ValueIndex
                    End If
                End If

                'Create event args
                Dim EventArgs As New OptionValueChangingEventArgs(ValueIndex, _TemporaryValues(ValueIndex), value)

                'Raise the temp event (Used to alert our parent OptionSet that a value has been set without alerting users that settings have been changed)
                OnTemporaryValueChanging(EventArgs)

                'If event isn't canceled, then actually set the value
                If (Not EventArgs.Cancel) Then
                    'Set value
                    _TemporaryValues(ValueIndex) = value

                    'Raise the temp event (Used to alert our parent OptionSet that a value has been set without alerting users that settings have been changed)
                    OnTemporaryValueChanged(EventArgs)
                End If
            End Set
        End Property

        Public Property Value As Object
            Get
                Return Me(_LowestValueIndex)
            End Get
            Set(value As Object)
                Me(_LowestValueIndex) = value
            End Set
        End Property

        Public ReadOnly Property LowestValueIndex As Integer
            Get
                Return _LowestValueIndex
            End Get
        End Property
#End Region

        #Region "Initialization metadata"
        Public ReadOnly Property ValueType As Type
            Get
                Return _ValueType
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property
        Public ReadOnly Property DefaultValue As Object
            Get
                Return _DefaultValue
            End Get
        End Property
        Public ReadOnly Property Category As String
            Get
                Return _Category
            End Get
        End Property
        Public ReadOnly Property Hidden As Boolean
            Get
                Return _Hidden
            End Get
        End Property
        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return _ReadOnly
            End Get
        End Property
        Public ReadOnly Property Editor As Type
            Get
                Return _Editor
            End Get
        End Property
        Public ReadOnly Property Converter As Type
            Get
                Return _Converter
            End Get
        End Property

#End Region

        #Region "Parent"
        Public Property Parent As OptionSet
            Get
                Return _Parent
            End Get
            Friend Set(value As OptionSet)
                _Parent = value
            End Set
        End Property

#End Region

        #Region "Events"
#Region "Primary"
        'EXTERNAL
        Public Event ValueChanged As OptionValueChangedEventHandler
        Protected Sub OnValueChanged(ByVal e As OptionValueChangedEventArgs)
            RaiseEvent ValueChanged(Me, e)
        End Sub

        'EXTERNAL
        Public Event ValueChanging As OptionValueChangingEventHandler
        Protected Sub OnValueChanging(ByVal e As OptionValueChangingEventArgs)
            RaiseEvent ValueChanging(Me, e)
        End Sub

        'INTERNAL
        Friend Event TemporaryValueChanged As OptionValueChangedEventHandler
        Protected Sub OnTemporaryValueChanged(ByVal e As OptionValueChangedEventArgs)
            RaiseEvent TemporaryValueChanged(Me, e)
        End Sub

        'INTERNAL
        Friend Event TemporaryValueChanging As OptionValueChangingEventHandler
        Protected Sub OnTemporaryValueChanging(ByVal e As OptionValueChangingEventArgs)
            RaiseEvent TemporaryValueChanging(Me, e)
        End Sub
#End Region
#End Region

        #Region "Functions"
        Public Function HasValueAtIndex(ValueIndex As Integer) As Boolean
            'Does this option contain a value at the specified index?
            Return _PermanentValues.ContainsKey(ValueIndex)
        End Function

        Public Sub ApplyNewValue()
            'Applies the value at _LowestValueIndex
            ApplyNewValue(_LowestValueIndex)
        End Sub

        Public Sub ApplyNewValue(ValueIndex As Integer)
            'Apply new value at the given index
            ApplyNewValue(ValueIndex, True)
        End Sub

        Public Sub ApplyNewValue(ValueIndex As Integer, CheckForChange As Boolean)
            'Why CheckForChange exists ------------------------
            'Did you know that ApplyNewValues() still needs to check for change and in completely different ways?
            'When we first set values, settings are loaded --- NOT ApplyNewValues() REMEMBER --- this means _PermanentValues is empty
            'We fill _TemporaryValues and _PermanentValues using the values in the settings by calling SetNewValue() or via properties
            'After this, _TemporaryValues contains the same values as _PermanentValues
            'But, if later something happens that sets some value in _TemporaryValues... Say, when a ValueChanged() fires and a NewValue() bound to
            'an option is called and a new value is set in _TemporaryValues because the user tabbed out of a focused TextBox.
            'Whether a new value was different than the old was determined in ValueChanged() because the sender's new temporary value was compared
            'to the sender's old permanent value.
            'So at the time ValueChanged is called: sender.Value(Index) <> sender.PermaValue(Index)
            'BUT
            'When ApplyNewValues() is called SOON after (because it's always called within NewValue()) to move the value from
            '_TemporaryValues to _PermanentValues, it would perform a check to see if the temporary value is different than the permanent
            'So at the time ApplyNewValues() is called: sender.Value(Index) = sender.PermaValue(Index)
            'The solution is to bypass this needless check when ApplyNewValues() calls this method because we've already checked
            '----------------------------------------------------------------
            If (HasValueAtIndex(ValueIndex)) Then
                'If we're checking for change and there is indeed change... OR we're not checking for a change in the first place
                If (CheckForChange AndAlso HasValueChanged(ValueIndex)) OrElse (Not CheckForChange) Then
                    'Create event args
                    Dim EventArgs As New OptionValueChangingEventArgs(ValueIndex, _PermanentValues(ValueIndex), _TemporaryValues(ValueIndex))

                    'Raise the changing event
                    OnValueChanging(EventArgs)

                    'If event isn't canceled, then actually set permavalue
                    If (Not EventArgs.Cancel) Then
                        'Set permanent value
                        _PermanentValues(ValueIndex) = _TemporaryValues(ValueIndex)

                        'Raise the changed event
                        OnValueChanged(EventArgs)
                    End If
                End If
            End If
        End Sub

        Public Sub ApplyNewValues()
            'Applies all temporary values
            ApplyNewValues(True)
        End Sub

        Public Sub ApplyNewValues(CheckForChange As Boolean)
            'Applies all temporary values
            For Each Index As Integer In _TemporaryValues.Keys
                ApplyNewValue(Index, CheckForChange)
            Next
        End Sub

        Public Sub CancelNewValue()
            'Cancels the current temporary value and makes it equal to the permanent value at _LowestValueIndex
            CancelNewValue(_LowestValueIndex)
        End Sub

        Public Sub CancelNewValue(ValueIndex As Integer)
            'Cancels the current temporary value and makes it equal to the permanent value at the given ValueIndex
            CancelNewValue(ValueIndex, True)
        End Sub

        Public Sub CancelNewValue(ValueIndex As Integer, CheckForChange As Boolean)
            'If we're not checking for change, you know, we're not checking for change
            If (HasValueAtIndex(ValueIndex)) Then
                'If we need to check for Change AND there is indeed change... or we don't need to check for change in the first place
                If ((CheckForChange AndAlso HasValueChanged(ValueIndex)) OrElse (Not CheckForChange)) Then
                    'Create event args
                    Dim EventArgs As New OptionValueChangedEventArgs(ValueIndex, _TemporaryValues(ValueIndex), _PermanentValues(ValueIndex))

                    'Set temporary value to be equal to permanent value
                    _TemporaryValues(ValueIndex) = _PermanentValues(ValueIndex)

                    'Raise the temporary value changed event
                    OnTemporaryValueChanged(EventArgs)
                End If
            End If
        End Sub

        Public Sub CancelNewValues()
            CancelNewValues(True)
        End Sub

        Public Sub CancelNewValues(CheckForChange As Boolean)
            'Cancels all temporary values and makes them equal to all permanent values
            For Each Index As Integer In _PermanentValues.Keys
                CancelNewValue(Index, CheckForChange)
            Next
        End Sub

        Public Function HasValueChanged() As Boolean
            'Has the current value at the base index form the permanent values collection changed?
            Return HasValueChanged(_LowestValueIndex)
        End Function

        Public Function HasValueChanged(ValueIndex As Integer) As Boolean
            'Has the current value at the given value index from the permanent values collection changed?
            'If we have that temporary value
            If (HasValueAtIndex(ValueIndex)) Then
                'If the temp value is null, it has changed unless the permanent value is null as well
                If (_TemporaryValues(ValueIndex) Is Nothing) Then
                    Return (_PermanentValues(ValueIndex) IsNot Nothing)
                End If

                'If the temp value is not null, then the two are different if they do not have the same value
                Return Not ((_TemporaryValues(ValueIndex)).Equals(_PermanentValues(ValueIndex)))
            End If

            'Or not
            Return False
        End Function

        Friend Function GetTemporaryValue() As Object
            Return _TemporaryValues(_LowestValueIndex)
        End Function

        Friend Function GetTemporaryValue(ValueIndex As Integer) As Object
            Return If((_TemporaryValues.ContainsKey(ValueIndex)), _TemporaryValues(ValueIndex), Nothing)
        End Function

        Public Function CreateAttributes() As Attribute()
            'Creates a new Attribute array comprised of the standard attributes of this property
            'Based on metadata the Option currently has - Re-evaluate every time
            Dim Attributes As New List(Of Attribute)(7)
            'Description
            If (Description IsNot Nothing) Then
                Attributes.Add(New DescriptionAttribute(Description))
            End If

            If (DefaultValue IsNot Nothing) Then
                Attributes.Add(New DefaultValueAttribute(DefaultValue))
            End If
            'Category
            If (Category IsNot Nothing) Then
                Attributes.Add(New CategoryAttribute(Category))
            End If
            'Hidden
            If (Hidden OrElse (Not HasValueAtIndex(OptionDescriptor.CurrentValueIndex))) Then
                Attributes.Add(New BrowsableAttribute(False))
            End If
            'ReadOnly
            If ([ReadOnly]) Then
                Attributes.Add(New ReadOnlyAttribute(True))
            End If
            'Editor
            If (Editor IsNot Nothing) Then
                Attributes.Add(New EditorAttribute(Editor, GetType(UITypeEditor)))
            End If
            'Converter
            If (Converter IsNot Nothing) Then
                Attributes.Add(New TypeConverterAttribute(Converter))
            End If

            'Done - Return attributes as array
            Return Attributes.ToArray
        End Function
#End Region

        #Region "Save"
        Public Function Save() As XmlTag
            'Save as an XmlTag
            Return Save(_LowestValueIndex, True)
        End Function
        Public Function Save(ValueIndex As Integer) As XmlTag
            'Save as an XmlTag
            Return Save(ValueIndex, True)
        End Function
        Public Function Save(IgnoreDuplicateValues As Boolean) As XmlTag
            'Save as an XmlTag
            Return Save(_LowestValueIndex, IgnoreDuplicateValues)
        End Function

        Public Function Save(ValueIndex As Integer, IgnoreDuplicateValues As Boolean) As XmlTag
            'Save as an XmlTag

            If (Not HasValueAtIndex(ValueIndex)) Then
                Return Nothing
            End If

            If (IgnoreDuplicateValues) Then
                'Find the last different value before we get to Me(ValueIndex)
                'Get ordered index
                Dim SortedIndices As New List(Of Integer)(_PermanentValues.Keys)
                SortedIndices.Sort()
                Dim LastValue As Object = _DefaultValue

                'Search backwards until we get to ValueIndex
                Dim SortedIndex As Integer = (SortedIndices.Count - 1)

                While (SortedIndices(SortedIndex) <> ValueIndex)
                    LastValue = _PermanentValues(SortedIndices(SortedIndex))
                    SortedIndex -= 1
                End While

                'See if the value at ValueIndex is different than last value
                If (_PermanentValues(ValueIndex) Is Nothing) Then
                    If (LastValue Is Nothing) Then
                        'Values are both the same "nothing"
                        Return Nothing
                    End If
                Else
                    If (_PermanentValues(ValueIndex).Equals(LastValue)) Then
                        'Values are literally the same
                        Return Nothing
                    End If
                End If
            End If

            'Add this option's attributes to the attributes list
            Dim Attributes As New Dictionary(Of String, String)(2)
            Attributes.Add(XmlNameAttribute, Name)
            Attributes.Add(XmlValueAttribute, EncryptValue(ValueAsString(ValueIndex), _EncryptKey))

            'Return results -----------------------
            'Create new XmlTag from given params here!
            Return New XmlTag(XmlTagName, Attributes)
            '--------------------------------------
        End Function
#End Region

        #Region "Load"
        Public Sub Load(Tag As XmlTag)
            Load(Tag, _LowestValueIndex)
        End Sub

        Public Sub Load(Tag As XmlTag, ValueIndex As Integer)
            'Begin loading process
            'Validate XmlTag
            If (Tag.Name <> XmlTagName) Then
                Throw New ArgumentException("Given XML tag's name is '" & Tag.Name & "' where '" & XmlTagName & "' was expected.")
            ElseIf (Initialized) Then
                'If this Option is initialized, make sure we're loading from the right tag...
                If (Tag.Attributes(XmlNameAttribute) <> _Name) Then
                    Throw New ArgumentException("The given XML tag contains a value for an Option named '" & Tag.Attributes(XmlNameAttribute) & "' but this Option's name is '" & _Name & "'.")
                Else
                    'This is full blown new value
                    Me(ValueIndex) = CreateConverter().ConvertFrom(DecryptValue(Tag.Attributes(XmlValueAttribute), _EncryptKey))
                End If
            Else
                'This is not a full blown new value
                'Value is of type string until initialized - _PermanentValue should already be a string as well
                _Name = Tag.Attributes(XmlNameAttribute)
                _ValueType = GetType(String)
                Me(ValueIndex) = Tag.Attributes(XmlValueAttribute)
            End If

            'Apply the loaded value
            ApplyNewValue(ValueIndex)

            'Done
        End Sub
#End Region

        #Region "Cloning"
        Public Function Clone() As Object Implements System.ICloneable.Clone
            'Create new Option and copy initialized metadata over
            Dim NewOption As New [Option](_Name)
            NewOption._Category = _Category
            NewOption._Converter = _Converter
            NewOption._Description = _Description
            NewOption._Editor = _Editor
            NewOption._EncryptKey = _EncryptKey
            NewOption._Hidden = _Hidden
            NewOption._Initialized = _Initialized
            NewOption._LowestValueIndex = _LowestValueIndex
            NewOption._Name = _Name
            NewOption._ReadOnly = _ReadOnly
            NewOption._ValueType = _ValueType

            If (TypeOf _DefaultValue Is ICloneable) Then
                NewOption._DefaultValue = (TryCast(_DefaultValue, ICloneable).Clone)
            Else
                NewOption._DefaultValue = _DefaultValue
            End If

            'Copy permanent values (which are all ValueType) but also clone if possible
            NewOption._PermanentValues = New Dictionary(Of Integer, Object)(_PermanentValues.Count)

            For Each Item As KeyValuePair(Of Integer, Object) In _PermanentValues
                Dim NewValue As Object

                If (TypeOf Item.Value Is ICloneable) Then
                    NewValue = (TryCast(Item.Value, ICloneable).Clone)
                Else
                    NewValue = Item.Value
                End If

                NewOption(Item.Key) = NewValue
            Next

            'Copy temp values (which are all ValueType)
            NewOption.ApplyNewValues(False) 'Merge values (needed after init from XML)

            'Copy all events
            'Take all the invocation handles and add them as values to the new option (thus registering our new object to accept events too)
            If (ValueChangedEvent IsNot Nothing) Then
                For Each Handle As [Delegate] In ValueChangedEvent.GetInvocationList()
                    AddHandler NewOption.ValueChanged, TryCast(Handle, OptionValueChangedEventHandler)
                Next

                'Remove the new option's parent OptionSet from the event's handles so we don't establish parental status twice (which will cause dup settings registration)
                'Only if there is a parent
                If (Parent IsNot Nothing) Then
                    RemoveHandler NewOption.ValueChanged, AddressOf Parent.OptionValueChangedReceived
                End If
            End If

            If (ValueChangingEvent IsNot Nothing) Then
                For Each Handle As [Delegate] In ValueChangingEvent.GetInvocationList()
                    AddHandler NewOption.ValueChanging, TryCast(Handle, OptionValueChangingEventHandler)
                Next

                If (Parent IsNot Nothing) Then
                    RemoveHandler NewOption.ValueChanging, AddressOf Parent.OptionValueChangingReceived
                End If
            End If

            If (TemporaryValueChangedEvent IsNot Nothing) Then
                For Each Handle As [Delegate] In TemporaryValueChangedEvent.GetInvocationList()
                    AddHandler NewOption.TemporaryValueChanged, TryCast(Handle, OptionValueChangedEventHandler)
                Next

                If (Parent IsNot Nothing) Then
                    RemoveHandler NewOption.TemporaryValueChanged, AddressOf Parent.OptionTemporaryValueChangedReceived
                End If
            End If

            If (TemporaryValueChangingEvent IsNot Nothing) Then
                For Each Handle As [Delegate] In TemporaryValueChangingEvent.GetInvocationList()
                    AddHandler NewOption.TemporaryValueChanging, TryCast(Handle, OptionValueChangingEventHandler)
                Next

                If (Parent IsNot Nothing) Then
                    RemoveHandler NewOption.TemporaryValueChanging, AddressOf Parent.OptionTemporaryValueChangingReceived
                End If
            End If

            'Done
            Return NewOption
        End Function
#End Region

        Private Function ValueAsString(ValueIndex As Integer) As String
            'Convert value to string
            Return TryCast(CreateConverter.ConvertTo(Me(ValueIndex), GetType(String)), String) 'Lowers needed complexity
        End Function

        Private Function CreateConverter() As TypeConverter
            'Just a little code that retrieves the converter to use
            'Returns instanciated version of type _Converter if it is not null
            'Otherwise, returns the registered converter for type _ValueType via TypeDescriptor.GetConverter
            'Remember, _ValueType is a string until this Option is initialized.
            Return If((Converter Is Nothing), TypeDescriptor.GetConverter(ValueType), TryCast(Converter.GetConstructor(Type.EmptyTypes).Invoke(Nothing), TypeConverter))
        End Function

    End Class
#End Region

    #Region "OptionInitializer"
    Public Class OptionInitializer
        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object)
            Me.New(ValueType, DefaultValue, New Integer() {0})
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ParamArray ValueIndices As Integer())
            Me.New(ValueType, DefaultValue, Nothing, ValueIndices)
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String)
            Me.New(ValueType, DefaultValue, Description, New Integer() {0})
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ParamArray ValueIndices As Integer())
            Me.New(ValueType, DefaultValue, Description, Nothing, ValueIndices)
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String)
            Me.New(ValueType, DefaultValue, Description, Category, New Integer() {0})
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ParamArray ValueIndices As Integer())
            Me.New(ValueType, DefaultValue, Description, Category, False, ValueIndices)
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean)
            Me.New(ValueType, DefaultValue, Description, Category, Hidden, New Integer() {0})
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ParamArray ValueIndices As Integer())
            Me.New(ValueType, DefaultValue, Description, Category, Hidden, False, ValueIndices)
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean)
            Me.New(ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], New Integer() {0})
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ParamArray ValueIndices As Integer())
            Me.New(ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], Nothing, ValueIndices)
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String)
            Me.New(ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, New Integer() {0})
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, ParamArray ValueIndices As Integer())
            Me.New(ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Nothing, ValueIndices)
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, Editor As Type)
            Me.New(ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Editor, New Integer() {0})
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, Editor As Type, ParamArray ValueIndices As Integer())
            Me.New(ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Editor, Nothing, ValueIndices)
        End Sub

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, Editor As Type, Converter As Type)
            Me.New(ValueType, DefaultValue, Description, Category, Hidden, [ReadOnly], EncryptKey, Editor, Converter, New Integer() {0})
        End Sub

        Private _DefaultValue As Object = Nothing
        Private _ValueType As Type = Nothing
        Private _Description As String = Nothing
        Private _Category As String = Nothing
        Private _Hidden As Boolean = False
        Private _ReadOnly As Boolean = False
        Private _Editor As Type = Nothing
        Private _Converter As Type = Nothing
        Private _EncryptKey As String = Nothing
        Private _ValueIndices As Integer() = Nothing

        Public Sub New(ByVal ValueType As Type, ByVal DefaultValue As Object, ByVal Description As String, ByVal Category As String, ByVal Hidden As Boolean, ByVal [ReadOnly] As Boolean, ByVal EncryptKey As String, Editor As Type, Converter As Type, ParamArray ValueIndices As Integer())
            _ValueType = ValueType
            _DefaultValue = DefaultValue
            _Description = Description
            _Category = Category
            _Hidden = Hidden
            _ReadOnly = [ReadOnly]
            _Editor = Editor
            _Converter = Converter
            _EncryptKey = EncryptKey
            _ValueIndices = ValueIndices
        End Sub

        Public Property ValueType As Type
            Get
                Return _ValueType
            End Get
            Set(value As Type)
                _ValueType = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
            End Set
        End Property

        Public Property DefaultValue As Object
            Get
                Return _DefaultValue
            End Get
            Set(value As Object)
                _DefaultValue = value
            End Set
        End Property

        Public Property Category As String
            Get
                Return _Category
            End Get
            Set(value As String)
                _Category = value
            End Set
        End Property

        Public Property Hidden As Boolean
            Get
                Return _Hidden
            End Get
            Set(value As Boolean)
                _Hidden = value
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return _ReadOnly
            End Get
            Set(value As Boolean)
                _ReadOnly = value
            End Set
        End Property

        Public Property Editor As Type
            Get
                Return _Editor
            End Get
            Set(value As Type)
                _Editor = value
            End Set
        End Property

        Public Property Converter As Type
            Get
                Return _Converter
            End Get
            Set(value As Type)
                _Converter = value
            End Set
        End Property

        Public Property EncryptKey As String
            Get
                Return _EncryptKey
            End Get
            Set(value As String)
                _EncryptKey = value
            End Set
        End Property

        Public Property ValueIndices As Integer()
            Get
                Return _ValueIndices
            End Get
            Set(value As Integer())
                _ValueIndices = value
            End Set
        End Property
    End Class
#End Region

    #Region "OptionValueChanged[ing]EventArgs"
    Public Class OptionValueChangedEventArgs
        Inherits EventArgs

        Public Sub New(ByVal ValueIndex As Integer, ByVal OldValue As Object, ByVal NewValue As Object)
            _ValueIndex = ValueIndex
            _OldValue = OldValue
            _NewValue = NewValue
        End Sub

        Private _ValueIndex As Integer
        Private _OldValue As Object
        Private _NewValue As Object

        Public ReadOnly Property ValueIndex As Integer
            Get
                Return _ValueIndex
            End Get
        End Property

        Public ReadOnly Property OldValue As Object
            Get
                Return _OldValue
            End Get
        End Property

        Public ReadOnly Property NewValue As Object
            Get
                Return _NewValue
            End Get
        End Property
    End Class

    Public Class OptionValueChangingEventArgs
        Inherits OptionValueChangedEventArgs

        Public Sub New(ByVal ValueIndex As Integer, ByVal OldValue As Object, ByVal NewValue As Object)
            MyBase.New(ValueIndex, OldValue, NewValue)
        End Sub

        Private _Cancel As Boolean = False

        Public Property Cancel As Boolean
            Get
                Return _Cancel
            End Get
            Set(value As Boolean)
                _Cancel = value
            End Set
        End Property
    End Class
#End Region

    #Region "OptionDescriptor"
    Friend Class OptionDescriptor
        Inherits PropertyDescriptor

        'Value index static settings
        Public Shared Property CurrentValueIndex As Integer = 0
        Public Shared Property PropogateChanges As Boolean = True

        'Create descriptor
        Public Sub New(ByVal [Option] As [Option])
            MyBase.New([Option].Name, [Option].CreateAttributes)

            _Option = [Option]
        End Sub

        'Option
        Private _Option As [Option]

        Public ReadOnly Property [Option] As [Option]
            Get
                Return _Option
            End Get
        End Property

        'Return the base type for this descriptor
        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType([Option])
            End Get
        End Property

        'RO?
        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return _Option.[ReadOnly]
            End Get
        End Property

        'Send back a value type and process value types
        Public Overrides ReadOnly Property PropertyType As Type
            Get
                'Return ValueType of current Option setting
                Return _Option.ValueType
            End Get
        End Property

        'GetValue and SetValue from the current index

        Public Overrides Function GetValue(ByVal Component As Object) As Object
            'Get value from current value index
            Return _Option.GetTemporaryValue(CurrentValueIndex)
        End Function

        Public Overrides Sub SetValue(ByVal Component As Object, ByVal Value As Object)
            'Validate type
            If (Value.GetType IsNot _Option.ValueType) Then
                Throw New ArgumentException("Given value is of type '" & Value.GetType.Name & "' but the Option expects values of type '" & _Option.ValueType.Name & "'.")
            End If

            'Set value at current index
            _Option(CurrentValueIndex) = Value

            'Propogate Value to other indexes?
            If (PropogateChanges) Then
                'If this value is propogated, set values at lower indexes as necessary
                For X As Integer = CurrentValueIndex To 0 Step -1
                    If (_Option.HasValueAtIndex(X)) Then
                        _Option(X) = Value
                    End If
                Next
            End If
        End Sub

        'Allow the user to reset a value

        Public Overrides Sub ResetValue(ByVal Component As Object)
            _Option.CancelNewValue(CurrentValueIndex)
        End Sub

        Public Overrides Function CanResetValue(ByVal Component As Object) As Boolean
            'Can reset 
            Return _Option.HasValueChanged(CurrentValueIndex)
        End Function

        Public Overrides Function ShouldSerializeValue(ByVal Component As Object) As Boolean
            'Should we save if CanResetValue(Component) is True
            Return CanResetValue(Component)
        End Function

    End Class
#End Region

End Namespace
