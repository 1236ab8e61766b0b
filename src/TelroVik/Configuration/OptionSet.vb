Imports System.Collections.Generic
Imports System.ComponentModel
Imports TelroVik.Xml

Namespace TelroVik.Configuration

    ''' <summary>
    ''' Represents a set of options that a user can set.
    ''' </summary>
    Public Class OptionSet
        Implements ICustomTypeDescriptor, ICloneable

#Region "Constants"
        ' Some things are string constants for XML reading.
        Public Const XmlTagName As String = "options"
        ''' <summary>
        ''' These names appear in the saved XML. Save writes them and Load looks them up, so
        ''' renaming any of them stops files saved earlier from restoring their names, order and
        ''' default.
        ''' </summary>
        Public Const XmlNameAttribute As String = "name"
        ''' <summary>
        ''' The default attribute holds the Name of the default Option, not its position.
        ''' </summary>
        Public Const XmlDefaultAttribute As String = "default"
        ''' <summary>
        ''' The order attribute is written only for a nonzero OrderIndex. Load leaves OrderIndex
        ''' untouched when the attribute is absent, so 0 is implied only for a fresh set.
        ''' </summary>
        Public Const XmlOrderAttribute As String = "order"
#End Region

#Region "Option Storage"
        ' _Name : String
        ' Holds the name of the OptionSet.
        Private _Name As String

        ' _Options : Dictionary(String, Option)
        ' Holds the Options in this set.
        Private _Options As Dictionary(Of String, [Option])

        ' _Default : Option
        ' Contains the default Option that gets focus.
        Private _Default As [Option]

        ' _Children : Dictionary(String, OptionSet)
        ' Contains the OptionSet children.
        Private _Children As Dictionary(Of String, OptionSet)
#End Region

        ' _IconIndex, _SelectedIconIndex : Int
        ' Specifies the icon shown for the option.
        Private _IconIndex As Integer
        ''' <summary>
        ''' Neither icon index is range-checked. Both are stored as given and copied by Clone.
        ''' </summary>
        Private _SelectedIconIndex As Integer

        ' _OrderIndex : Int
        ' Specifies the order these options and children are shown.
        Private _OrderIndex As Integer

        ''' <summary>
        ''' Creates a new, empty OptionSet with the given name.
        ''' </summary>
        ''' <param name="Name">The name of the OptionSet.</param>
        ''' <remarks>Deserializers are likely to create empty
        ''' OptionSets, then call Deserialize() to fill them in.
        ''' Thus, the need for a default constructor.</remarks>
        Public Sub New(ByVal Name As String)
            ' The name is the key a parent stores this set under, so it must be unique among
            ' siblings. Options and child sets live in separate dictionaries, so an Option and a
            ' child set may share a name.
            Me._Name = Name
            Me._Options = New Dictionary(Of String, [Option])
            Me._Default = Nothing
            Me._Children = New Dictionary(Of String, OptionSet)
            Me._IconIndex = 0
            Me._SelectedIconIndex = 0
            Me._OrderIndex = 0
            ' A new set has no parent until AddOptionSet attaches it.
            Me._Parent = Nothing
        End Sub
        ''' <summary>
        ''' Used only by Clone, which overwrites the empty name straight away.
        ''' </summary>
        Private Sub New()
            Me.New(String.Empty)
        End Sub

        ''' <summary>
        ''' Gets or sets the name of the OptionSet.
        ''' </summary>
        Public Property Name() As String
            Get
                Return Me._Name
            End Get

            Set(ByVal Value As String)
                ' If we have a parent, the Parent's
                ' Children dictionary needs to be updated.
                If Not (Me.Parent Is Nothing) Then
                    ' The parent keyed this set under its old name. That key must go before _Name
                    ' changes, or the stale key would stay behind.
                    Me.Parent._Children.Remove(Me.Name)
                End If

                ' Change the name.
                Me._Name = Value

                ' Update the Parent's Children dictionary.
                If Not (Me.Parent Is Nothing) Then
                    ' If a sibling already has the new name, Add throws here. By then the old key
                    ' is gone and _Name has already changed.
                    Me.Parent._Children.Add(Me._Name, Me)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the Options within this OptionSet.
        ''' </summary>
        ''' <remarks>This gets returned as a copy of the internal
        ''' Options list, so any changes to the returned list are
        ''' not reflected in the OptionSet.</remarks>
        Public ReadOnly Property Options() As List(Of [Option])
            Get
                ' The list is built fresh on each call. Its order is the dictionary's enumeration
                ' order, which Dictionary does not guarantee; Save, GetProperties and the
                ' recursive methods all follow it.
                Return New List(Of [Option])(Me._Options.Values)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the default option in the OptionSet.
        ''' </summary>
        ''' <exception cref="System.ArgumentException">The given Option
        ''' is not in the set.</exception>
        Public Property DefaultOption() As [Option]
            Get
                Return Me._Default
            End Get

            Set(ByVal Value As [Option])
                ' Nothing is accepted and clears the default. Membership is checked by name only.
                If Not Value Is Nothing AndAlso Not Me.HasOption(Value.Name) Then
                    ' Do not allow them to set the default to
                    ' an Option that isn't in the set.
                    Throw New ArgumentException("The given Option is not in the set.")
                End If

                Me._Default = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets sub OptionSets, if any.
        ''' </summary>
        ''' <remarks>This gets returned as a copy of the internal
        ''' Children list, so any changes to the returned list are
        ''' not reflected in the OptionSet.</remarks>
        Public ReadOnly Property Children() As List(Of OptionSet)
            Get
                ' Only the list is new. It holds the same child instances, so changes made to a
                ' child through it do affect this set.
                Return New List(Of OptionSet)(Me._Children.Values)
            End Get
        End Property


        ''' <summary>
        ''' Gets or sets the icon that represents this
        ''' option.
        ''' </summary>
        ''' <remarks>This is only applicable if the Configuration
        ''' Dialog is using an Icon List.</remarks>
        Public Property IconIndex() As Integer
            Get
                Return Me._IconIndex
            End Get

            Set(ByVal Value As Integer)
                Me._IconIndex = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the icon used when the option is
        ''' selected on the Configuration Dialog.
        ''' </summary>
        ''' <remarks>This only has relevance when the Configuration
        ''' Dialog is using an Icon List.</remarks>
        Public Property SelectedIconIndex() As Integer
            Get
                Return Me._SelectedIconIndex
            End Get

            Set(ByVal Value As Integer)
                Me._SelectedIconIndex = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the order index of this OptionSet.
        ''' </summary>
        Public Property OrderIndex() As Integer
            Get
                Return Me._OrderIndex
            End Get

            Set(ByVal Value As Integer)
                ' OptionSetIndexSorter reads this value, and it is written to XML only when
                ' nonzero.
                Me._OrderIndex = Value
            End Set
        End Property

        ' _Parent : OptionSet
        ' Hold the parent OptionSet, if any.
        Private _Parent As OptionSet

        ''' <summary>
        ''' Gets the parent OptionSet.
        ''' </summary>
        Public Property Parent() As OptionSet
            Get
                Return Me._Parent
            End Get

            Friend Set(ByVal Value As OptionSet)
                ' Setting Parent alone does not touch the parent's Children dictionary.
                ' AddOptionSet and RemoveOptionSet set both sides.
                Me._Parent = Value
            End Set
        End Property

#Region "Option Events"
        ''' <summary>
        ''' Occurs when an option's value has changed.
        ''' </summary>
        Public Event OptionValueChanged As OptionValueChangedEventHandler

        ''' <summary>
        ''' Signals that an option's value has changed.
        ''' </summary>
        ''' <param name="Sender">The Option that changed value.</param>
        ''' <param name="e">Information about the event.</param>
        Protected Sub OnOptionValueChanged(ByVal Sender As Object, ByVal e As OptionValueChangedEventArgs)
            ' Only Options added directly to this set feed these events. AddOptionSet does not
            ' subscribe to a child set's events, so changes inside child sets are not raised here.
            RaiseEvent OptionValueChanged(Sender, e)
        End Sub


        ''' <summary>
        ''' Occurs when an option's value is changing.
        ''' </summary>
        Public Event OptionValueChanging As OptionValueChangingEventHandler

        ''' <summary>
        ''' Signals that an option's value is changing.
        ''' </summary>
        ''' <param name="Sender">The Option that is changing value.</param>
        ''' <param name="e">Information about the event.</param>
        Protected Sub OnOptionValueChanging(ByVal Sender As Object, ByVal e As OptionValueChangingEventArgs)
            RaiseEvent OptionValueChanging(Sender, e)
        End Sub


        ''' <summary>
        ''' Occurs when an's option's temporary value has changed.
        ''' </summary>
        Friend Event OptionTemporaryValueChanged As OptionValueChangedEventHandler

        ''' <summary>
        ''' Signals that an option's temporary value has changed.
        ''' </summary>
        ''' <param name="Sender">The Option whose temporary value has changed.</param>
        ''' <param name="e">Information about the event.</param>
        Protected Sub OnOptionTemporaryValueChanged(ByVal Sender As Object, ByVal e As OptionValueChangedEventArgs)
            ' The temporary value events are Friend, so only code in this assembly can handle
            ' them.
            RaiseEvent OptionTemporaryValueChanged(Sender, e)
        End Sub


        ''' <summary>
        ''' Occurs when an option's temporary valus is changing.
        ''' </summary>
        Friend Event OptionTemporaryValueChanging As OptionValueChangingEventHandler

        ''' <summary>
        ''' Signals than an option's temporary value is changing.
        ''' </summary>
        ''' <param name="Sender">The Option that is changing
        ''' its temporary value.</param>
        ''' <param name="e">Information about the event.</param>
        Protected Sub OnOptionTemporaryValueChanging(ByVal Sender As Object, ByVal e As OptionValueChangingEventArgs)
            RaiseEvent OptionTemporaryValueChanging(Sender, e)
        End Sub
#End Region

        ''' <summary>
        ''' Adds an Option to the OptionSet.
        ''' </summary>
        ''' <param name="O">The Option to add.</param>
        ''' <remarks>Simply looks into the Option's Name
        ''' property to determine the dictionary index.</remarks>
        Public Sub AddOption(ByVal O As [Option])
            ' Register with the Option's events.
            AddHandler O.ValueChanged, AddressOf OptionValueChangedReceived
            ' The handlers and Parent are set before the final Add. A duplicate name makes that
            ' Add throw with them already attached.
            AddHandler O.ValueChanging, AddressOf OptionValueChangingReceived
            AddHandler O.TemporaryValueChanged, AddressOf OptionTemporaryValueChangedReceived
            AddHandler O.TemporaryValueChanging, AddressOf OptionTemporaryValueChangingReceived

            ' If we are empty, set the default.
            If Me._Options.Count = 0 Then
                ' The first Option added becomes the default. Load can override this later through
                ' the default attribute.
                Me._Default = O
            End If

            ' Set the Option's parent.
            O.Parent = Me

            ' Add the Option.
            Me._Options.Add(O.Name, O)
        End Sub

        ''' <summary>
        ''' Adds an OptionSet to the OptionSet Children.
        ''' </summary>
        ''' <param name="OS">The OptionSet to add to the collection.</param>
        Public Sub AddOptionSet(ByVal OS As OptionSet)
            ' Parent is assigned before the Add, so a duplicate name throws with the parent
            ' already set. A set that still belongs to another parent is not removed from it.
            OS.Parent = Me
            Me._Children.Add(OS.Name, OS)
        End Sub

        ''' <summary>
        ''' Determines if the named Option is in the set.
        ''' </summary>
        ''' <param name="Name">The name of the Option to check.</param>
        ''' <returns>True if the named Option is in the set,
        ''' false otherwise.</returns>
        Public Function HasOption(ByVal Name As String) As Boolean
            ' Keys use the dictionary's default string comparer, so names that differ only in case
            ' are different Options.
            Return Me._Options.ContainsKey(Name)
        End Function

        ''' <summary>
        ''' Determines if the named OptionSet is in the set.
        ''' </summary>
        ''' <param name="Name">The name of the OptionSet to check.</param>
        ''' <returns>True if the named OptionSet is in the set,
        ''' false otherwise.</returns>
        Public Function HasOptionSet(ByVal Name As String) As Boolean
            Return Me._Children.ContainsKey(Name)
        End Function

        ''' <summary>
        ''' Gets the named Option from the set.
        ''' </summary>
        ''' <param name="Name">The name of the Option to get.</param>
        ''' <returns>The named Option if it exists, or Nothing.</returns>
        Public Function GetOption(ByVal Name As String) As [Option]
            If Me.HasOption(Name) Then
                ' Returns the stored instance, not a copy.
                Return Me._Options(Name)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Gets the named Option or creates it and adds it to the
        ''' OptionSet if it the set doesn't contain that Option.
        ''' </summary>
        ''' <param name="Name">The name of the Option to get or create.</param>
        ''' <returns>An Option instance.</returns>
        Public Function GetOrCreateOption(ByVal Name As String) As [Option]
            ' A missing name creates and attaches a new Option instead of failing, so a misspelled
            ' name yields an extra Option.
            If Me.HasOption(Name) Then
                Return Me.GetOption(Name)
            Else
                ' The Option doesn't exist,
                ' so we'll create it and add it.
                Dim Result As [Option]
                Result = New [Option](Name)
                Me.AddOption(Result)

                ' Return the created option.
                Return Result
            End If
        End Function

        ''' <summary>
        ''' Gets the named OptionSet from the set.
        ''' </summary>
        ''' <param name="Name">The name of the OptionSet to get.</param>
        ''' <returns>The named OptionSet if it exists, or Nothing.</returns>
        Public Function GetOptionSet(ByVal Name As String) As OptionSet
            If Me.HasOptionSet(Name) Then
                Return Me._Children(Name)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Gets the named set or creates it and adds it to the
        ''' OptionSet if the set doesn't contain that child set.
        ''' </summary>
        ''' <param name="Name">The name of the OptionSet to get or create.</param>
        ''' <returns>An OptionSet instance.</returns>
        Public Function GetOrCreateOptionSet(ByVal Name As String) As OptionSet
            ' A missing name creates and attaches an empty child set, just as GetOrCreateOption
            ' does for Options.
            If Me.HasOptionSet(Name) Then
                Return Me.GetOptionSet(Name)
            Else
                ' The set didn't yet exist,
                ' so we'll create it and add it in.
                Dim Result As OptionSet
                Result = New OptionSet(Name)
                Me.AddOptionSet(Result)

                ' Return the created set.
                Return Result
            End If
        End Function
        ''' <summary>
        ''' Removes the named Option from the OptionSet.
        ''' </summary>
        ''' <param name="Name">The name of the Option to remove.</param>
        Public Sub RemoveOption(ByVal Name As String)
            ' An unknown name is ignored rather than causing an error.
            If Not Me.HasOption(Name) Then
                Return
            End If

            ' Get the Option.
            Dim E As [Option]
            E = Me.GetOption(Name)

            ' Remove the Option, which no longer raises events through this set. A removed
            ' default gives way to a remaining Option.
            E.Parent = Nothing
            RemoveHandler E.ValueChanged, AddressOf OptionValueChangedReceived
            RemoveHandler E.ValueChanging, AddressOf OptionValueChangingReceived
            RemoveHandler E.TemporaryValueChanged, AddressOf OptionTemporaryValueChangedReceived
            RemoveHandler E.TemporaryValueChanging, AddressOf OptionTemporaryValueChangingReceived
            Me._Options.Remove(Name)
            If Me._Default Is E Then Me._Default = Me.Options.FirstOrDefault()
        End Sub

        ''' <summary>
        ''' Removes the named OptionSet from the set children.
        ''' </summary>
        ''' <param name="Name">The name of the OptionSet to remove.</param>
        Public Sub RemoveOptionSet(ByVal Name As String)
            If Not Me.HasOptionSet(name) Then
                Return
            End If

            ' Get the OptionSet.
            Dim E As OptionSet
            E = Me.GetOptionSet(name)

            ' Remove the OptionSet.
            E.Parent = Nothing
            Me._Children.Remove(name)
        End Sub

        ''' <summary>
        ''' Gets the ordered list of children OptionSets.
        ''' </summary>
        ''' <param name="Comparer">The IComparer used to compare
        ''' children OptionSets to create the sort order.</param>
        ''' <returns>A list of children OptionSets in the order
        ''' specified by the given Comparer.</returns>
        Public Function GetSortedChildren(ByVal Comparer As IComparer(Of OptionSet)) As List(Of OptionSet)
            Dim Result As List(Of OptionSet)
            ' Children is already a copy, so sorting it leaves the dictionary untouched.
            Result = Me.Children

            ' Without a comparer the result keeps the dictionary's enumeration order.
            If Not Comparer Is Nothing Then
                ' List.Sort is not stable, so sets that compare equal may come out in any order.
                Result.Sort(Comparer)
            End If

            Return Result
        End Function


        ''' <summary>
        ''' Determines if all of the options in the set have been
        ''' initialized.
        ''' </summary>
        ''' <param name="Recursive">Specifies if the query
        ''' should be recursive.</param>
        ''' <returns>True if all the options in the set have values,
        ''' false if they are not.</returns>
        Public Function AllOptionsInitialized(ByVal Recursive As Boolean) As Boolean
            ' A set with no Options and no children returns True.
            For Each O As [Option] In Me.Options
                If Not O.Initialized Then
                    Return False
                End If
            Next

            If Recursive Then
                For Each S As OptionSet In Me.Children
                    If Not S.AllOptionsInitialized(Recursive) Then
                        Return False
                    End If
                Next
            End If

            Return True
        End Function

        ''' <summary>
        ''' Determines if any of the options in the set have been
        ''' initialized.
        ''' </summary>
        ''' <param name="Recursive">Specifies if the query
        ''' should be recursive.</param>
        ''' <returns>True if any of the options in the set have values,
        ''' false if they are not.</returns>
        Public Function AnyOptionsInitialized(ByVal Recursive As Boolean) As Boolean
            ' A set with no Options and no children returns False.
            For Each O As [Option] In Me.Options
                If O.Initialized Then
                    Return True
                End If
            Next

            If Recursive Then
                For Each S As OptionSet In Me.Children
                    If S.AnyOptionsInitialized(Recursive) Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' Determines if there are any options in the current
        ''' OptionSet.
        ''' </summary>
        ''' <param name="Recursive">Specifies if the query should
        ''' be recursive.</param>
        ''' <returns>True if there are options in the set, false
        ''' if there aren't any options.</returns>
        Public Function HasOptions(ByVal Recursive As Boolean) As Boolean
            ' Without Recursive only this set's own Options count. Child sets that hold Options
            ' are ignored.
            If Me._Options.Count > 0 Then
                Return True
            End If

            If Recursive Then
                For Each S As OptionSet In Me.Children
                    If S.HasOptions(Recursive) Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' Uninitializes each Option in the OptionSet.
        ''' </summary>
        ''' <param name="Recursive">Specifies if the function
        ''' is recursive.</param>
        Public Sub UninitiazeAll(ByVal Recursive As Boolean)
            For Each O As [Option] In Me.Options
                O.Uninitialize()
            Next

            If Recursive Then
                For Each S As OptionSet In Me.Children
                    S.UninitiazeAll(Recursive)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Determines if a value exists at the given index
        ''' throughout the OptionSet
        ''' </summary>
        ''' <param name="ValueIndex">The value index 
        ''' to check.</param>
        ''' <returns>True if the given index has a value,
        ''' false if too few options in the option set have
        ''' a value for the given index.</returns>
        Public Function HasValueAtIndex(ByVal ValueIndex As Integer) As Boolean
            ' Recursively check to see if all
            ' children have a value.
            For Each S As OptionSet In Me.Children
                ' Every Option in every descendant must have a value at this index. One gap
                ' anywhere gives False, and an empty set gives True.
                If Not S.HasValueAtIndex(ValueIndex) Then
                    Return False
                End If
            Next

            ' Check every Option to see if it has a value.
            For Each O As [Option] In Me.Options
                If Not O.HasValueAtIndex(ValueIndex) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Asks all Options to ApplyNewValue()
        ''' </summary>
        ''' <remarks>
        ''' Each option will search its values and return
        ''' the index of the value with the highest priority
        ''' value.
        ''' </remarks>
        Public Sub ApplyNewValue()
            ' Uses index 0 with change checking on.
            Me.ApplyNewValue(0)
        End Sub

        ''' <summary>
        ''' Asks all Options to treat a value as the highest
        ''' priority and apply that value.
        ''' </summary>
        ''' <param name="ValueIndex">The index of the value to apply.</param>
        ''' <remarks>
        ''' The value index should range from 0 to the number of options
        ''' in the option set.
        ''' </remarks>
        Public Sub ApplyNewValue(ByVal ValueIndex As Integer)
            Me.ApplyNewValue(ValueIndex, True)
        End Sub

        ''' <summary>
        ''' Asks all Options to treat a value as the highest
        ''' priority and apply that value, or apply highest priority
        ''' value.
        ''' </summary>
        ''' <param name="ValueIndex">The index of the value to apply.</param>
        ''' <param name="CheckForChange">Specifies if dreft/original
        ''' values should be checked for differences to de-uninitialize
        ''' or uninitialize unapplied Options.</param>
        ''' <remarks>
        ''' The value index should range from 0 to the number of options
        ''' in the option set.
        ''' </remarks>
        Public Sub ApplyNewValue(ByVal ValueIndex As Integer, ByVal CheckForChange As Boolean)
            ' Depth first: child sets are processed before this set's own Options.
            For Each S As OptionSet In Me.Children
                S.ApplyNewValue(ValueIndex, CheckForChange)
            Next

            For Each O As [Option] In Me.Options
                O.ApplyNewValue(ValueIndex, CheckForChange)
            Next
        End Sub

        ''' <summary>
        ''' Calls ApplyNewValues on each Option in the OptionSet.
        ''' </summary>
        Public Sub ApplyNewValues()
            Me.ApplyNewValues(True)
        End Sub

        ''' <summary>
        ''' Calls ApplyNewValues on each Option in the OptionSet.
        ''' </summary>
        ''' <param name="CheckForChange">Specifies if values should be
        ''' checked for differences to uninitialize/deinitialize
        ''' Options with no changes.</param>
        Public Sub ApplyNewValues(ByVal CheckForChange As Boolean)
            For Each S As OptionSet In Me.Children
                S.ApplyNewValues(CheckForChange)
            Next

            For Each O As [Option] In Me.Options
                O.ApplyNewValues(CheckForChange)
            Next
        End Sub

        ''' <summary>
        ''' Removes a value from consideration in each child
        ''' OptionSet and Option.
        ''' </summary>
        ''' <param name="ValueIndex">The value to remove.</param>
        Public Sub CancelNewValue(ByVal ValueIndex As Integer)
            ' Passes CheckForChange as True, like the other shorthand overloads.
            Me.CancelNewValue(ValueIndex, True)
        End Sub

        ''' <summary>
        ''' Removes a value from consideration in each child
        ''' OptionSet and Option.
        ''' </summary>
        ''' <param name="ValueIndex">The value to remove.</param>
        ''' <param name="CheckForChange">Specifies if values
        ''' should be checked to determine uninitialization.</param>
        Public Sub CancelNewValue(ByVal ValueIndex As Integer, ByVal CheckForChange As Boolean)
            For Each S As OptionSet In Me.Children
                S.CancelNewValue(ValueIndex, CheckForChange)
            Next

            For Each O As [Option] In Me.Options
                O.CancelNewValue(ValueIndex, CheckForChange)
            Next
        End Sub

        ''' <summary>
        ''' Calls CancelNewValues() on each Option.
        ''' </summary>
        Public Sub CancelNewValues()
            Me.CancelNewValues(True)
        End Sub

        ''' <summary>
        ''' Calls CancelNewValues() on each Option.
        ''' </summary>
        ''' <param name="CheckForChange">Specifies if it should
        ''' check for changes when value deleted.</param>
        Public Sub CancelNewValues(ByVal CheckForChange As Boolean)
            For Each S As OptionSet In Me.Children
                S.CancelNewValues(CheckForChange)
            Next

            For Each O As [Option] In Me.Options
                O.CancelNewValues(CheckForChange)
            Next
        End Sub

        ''' <summary>
        ''' Determines if any Option has a different
        ''' value from the stored value.
        ''' </summary>
        ''' <param name="ValueIndex">Specifies which index
        ''' to check.</param>
        ''' <returns>True if an Option has a value different
        ''' from the original value, false if all options have
        ''' values that are either equal to the original
        ''' value, or have no value at all.</returns>
        Public Function HasValueChanged(ByVal ValueIndex As Integer) As Boolean
            ' Stops at the first changed Option found, looking in children first.
            For Each S As OptionSet In Me.Children
                If S.HasValueChanged(ValueIndex) Then
                    Return True
                End If
            Next

            For Each O As [Option] In Me.Options
                If O.HasValueChanged(ValueIndex) Then
                    Return True
                End If
            Next

            Return False
        End Function


        ''' <summary>
        ''' Serializes the OptionSet.
        ''' </summary>
        ''' <returns>An XmlTag.</returns>
        ''' <remarks>Simply iterates over the serialization of
        ''' each Option, adding the XmlTag of each Option into
        ''' the one tag.</remarks>
        Public Function Save() As XmlTag
            ' The shorter Save overloads default to index 0 and to IgnoreDuplicateValues True.
            Return Me.Save(0)
        End Function
        ''' <summary>
        ''' Serializes the OptionSet.
        ''' </summary>
        ''' <param name="ValueIndex">Specifies which value index to use.</param>
        ''' <returns>An XmlTag.</returns>
        ''' <remarks>Simply iterates over the serialization of
        ''' each Option, adding the XmlTag of each Option into
        ''' the one tag.</remarks>
        Public Function Save(ByVal ValueIndex As Integer) As XmlTag
            Return Me.Save(ValueIndex, True)
        End Function
        ''' <summary>
        ''' Serializes the OptionSet.
        ''' </summary>
        ''' <param name="IgnoreDuplicateValues">Specifies if
        ''' options with the same value as defaults should be
        ''' ignored.</param>
        ''' <returns>An XmlTag.</returns>
        ''' <remarks>Simply iterates over the serialization of
        ''' each Option, adding the XmlTag of each Option into
        ''' the one tag.</remarks>
        Public Function Save(ByVal IgnoreDuplicateValues As Boolean) As XmlTag
            Return Me.Save(0, IgnoreDuplicateValues)
        End Function
        ''' <summary>
        ''' Serializes the OptionSet.
        ''' </summary>
        ''' <param name="ValueIndex">Specifies which value index to use.</param>
        ''' <param name="IgnoreDuplicateValues">Specifies if
        ''' options with the same value as defaults should be
        ''' ignored.</param>
        ''' <returns>An XmlTag.</returns>
        ''' <remarks>Simply iterates over the serialization of
        ''' each Option, adding the XmlTag of each Option into
        ''' the one tag.</remarks>
        Public Function Save(ByVal ValueIndex As Integer, ByVal IgnoreDuplicateValues As Boolean) As XmlTag
            ' Own Options are written before child sets, each group in dictionary order.
            Dim Tag As XmlTag
            Dim Options As List(Of XmlTag)

            ' Create the List.
            Options = New List(Of XmlTag)

            ' Save in the Option children.
            For Each O As [Option] In Me.Options
                Tag = O.Save(ValueIndex, IgnoreDuplicateValues)

                ' Add the tag.
                If Not Tag Is Nothing Then
                    ' Options whose Save returns Nothing are left out of the output.
                    Options.Add(Tag)
                End If
            Next

            ' Save in the OptionSet children.
            For Each S As OptionSet In Me.Children
                Tag = S.Save(ValueIndex, IgnoreDuplicateValues)

                ' Add the tag.
                If Not Tag Is Nothing Then
                    Options.Add(Tag)
                End If
            Next

            ' If we don't have any children tags, then
            ' don't bother making a parent tag.
            If Options.Count = 0 Then
                ' A branch that produced no tags is dropped whole, with its name, order and
                ' default. Loading the file later leaves such a set as it was.
                Return Nothing
            End If

            ' Create the attributes.
            Dim Attributes As Dictionary(Of String, String)
            ' A capacity of 3 covers every attribute written: name, order and default.
            Attributes = New Dictionary(Of String, String)(3)
            Attributes.Add(OptionSet.XmlNameAttribute, Me.Name)

            ' Add the order attribute if the order index
            ' is something other than 0.
            If Me.OrderIndex <> 0 Then
                Attributes.Add(OptionSet.XmlOrderAttribute, Me.OrderIndex.ToString())
            End If

            ' If the Default is specified, add it.
            If Not Me._Default Is Nothing Then
                ' The default is written by name even if that Option produced no tag. Load applies
                ' the default only while reading a matching option tag, so such a default is not
                ' restored.
                Attributes.Add(OptionSet.XmlDefaultAttribute, Me._Default.Name)
            End If

            ' Create and save the tag initialization.
            Return New XmlTag(OptionSet.XmlTagName, Attributes, Options)
        End Function

        ''' <summary>
        ''' Deserializes the OptionSet.
        ''' </summary>
        ''' <param name="Tag">The XmlTag to read from.</param>
        ''' <remarks>Name is read, but only set if the OptionSet's
        ''' name is empty.</remarks>
        Public Sub Load(ByVal Tag As XmlTag)
            Me.Load(Tag, 0)
        End Sub
        ''' <summary>
        ''' Deserializes the OptionSet.
        ''' </summary>
        ''' <param name="Tag">The XmlTag to read from.</param>
        ''' <param name="ValueIndex">The index of the value
        ''' to set.</param>
        ''' <remarks>Name is read, but only set if the OptionSet's
        ''' name is empty.</remarks>
        Public Sub Load(ByVal Tag As XmlTag, ByVal ValueIndex As Integer)
            ' Make sure the tag is the right name.
            If Tag.Name <> OptionSet.XmlTagName Then
                ' A wrong tag is rejected before anything in the set changes.
                Throw New System.ArgumentException("Given XML tag's name is '" & Tag.Name & "' where '" & OptionSet.XmlTagName & "' was expected.")
            End If

            ' Reset the name if it has no set name.
            If Me._Name = String.Empty OrElse Me._Name Is Nothing Then
                ' An existing name is kept even when the file names the set differently.
                Me._Name = Tag.Attributes(OptionSet.XmlNameAttribute)
            End If

            ' Get the order attribute, if any.
            If Tag.Attributes.ContainsKey(XmlOrderAttribute) Then
                ' Integer.Parse throws FormatException on a non-numeric order value. By then at
                ' most the name has been changed, because the children are read afterwards.
                Me._OrderIndex = Integer.Parse(Tag.Attributes(XmlOrderAttribute))
            End If

            ' Load options.
            For Each Child As XmlTag In Tag.Children
                Select Case Child.Name
                    ' Child tags named "option" are Options. An existing Option with the same name
                    ' is reused and loaded into, so Load merges: Options absent from the file keep
                    ' their current state.
                    Case "option"
                        Dim Now As String
                        Now = Child.Attributes(XmlNameAttribute)
                        Dim NewOption As [Option]
                        ' In an empty set, the first Option created here becomes the default
                        ' through AddOption, whatever the default attribute says. The check below
                        ' moves the default when a tag's name matches.
                        NewOption = Me.GetOrCreateOption(Now)
                        NewOption.Load(Child, ValueIndex)

                        ' Set the default if we need to.
                        Dim SetDefault As Boolean
                        If Tag.Attributes.ContainsKey(XmlDefaultAttribute) Then
                            ' The match is an exact string comparison against each option tag's
                            ' name.
                            SetDefault = (Now = Tag.Attributes(XmlDefaultAttribute))
                        Else
                            SetDefault = False
                        End If

                        If SetDefault Then
                            Me._Default = NewOption
                        End If

                    Case OptionSet.XmlTagName
                        Dim Now As String
                        Now = Child.Attributes(XmlNameAttribute)
                        Dim NewOptionSet As OptionSet
                        ' Child sets merge the same way and are loaded with the same ValueIndex.
                        NewOptionSet = Me.GetOrCreateOptionSet(Now)
                        NewOptionSet.Load(Child, ValueIndex)

                    ' Unknown child tags are skipped without error.
                    Case Else
                        ' ignore
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Creates a copy of the OptionSet.
        ''' </summary>
        ''' <returns>A copy of the OptionSet.</returns>
        ''' <remarks>Straight and recursive.</remarks>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim Result As OptionSet
            ' The private constructor gives an empty name, which is replaced below.
            Result = New OptionSet()

            ' Copy member data that can be copied directly.
            Result._IconIndex = Me._IconIndex
            ' Parent is not copied, so the clone has no parent until it is added somewhere.
            Result._Name = Me._Name
            Result._OrderIndex = Me._OrderIndex
            Result._SelectedIconIndex = Me._SelectedIconIndex

            ' Clone the options.
            Result._Options = New Dictionary(Of String, [Option])(Me._Options.Count)
            For Each Now As KeyValuePair(Of String, [Option]) In Me._Options
                Dim CNow As [Option]
                CNow = TryCast(Now.Value.Clone(), [Option])

                ' Set the default if need be.
                If Me._Default Is Now.Value Then
                    ' The default is matched by reference, so the clone's default is the copy of
                    ' the original default. If the original has no default, AddOption still makes
                    ' the first cloned Option the default.
                    Result._Default = CNow
                End If

                ' Add the option.
                Result.AddOption(CNow)
            Next

            ' Validate events in the result.

            ' Value changed.
            If Not Me.OptionValueChangedEvent Is Nothing Then
                ' OptionValueChangedEvent is the hidden delegate field VB generates for the event;
                ' it is Nothing when no handler is attached. Every handler on the original is
                ' added to the clone, so subscribers to the original also hear the clone.
                For Each H As [Delegate] In Me.OptionValueChangedEvent.GetInvocationList
                    AddHandler Result.OptionValueChanged, TryCast(H, OptionValueChangedEventHandler)
                Next

                ' If we have the same parent as the event we cloned,
                ' we don't want one event copied so that the other
                ' can be used to remove the clone from the original
                ' parent.
                If Not Me.Parent Is Nothing Then
                    RemoveHandler Result.OptionValueChanged, AddressOf Me.Parent.OptionValueChangedReceived
                End If
            End If

            ' Value changing.
            If Not Me.OptionValueChangingEvent Is Nothing Then
                For Each H As [Delegate] In Me.OptionValueChangingEvent.GetInvocationList
                    AddHandler Result.OptionValueChanging, TryCast(H, OptionValueChangingEventHandler)
                Next

                ' If we have the same parent as the event we cloned,
                ' we don't want one event copied so that the other
                ' can be used to remove the clone from the original
                ' parent.
                If Not Me.Parent Is Nothing Then
                    RemoveHandler Result.OptionValueChanging, AddressOf Me.Parent.OptionValueChangingReceived
                End If
            End If

            ' Temporary value changed.
            If Not Me.OptionTemporaryValueChangedEvent Is Nothing Then
                For Each H As [Delegate] In Me.OptionTemporaryValueChangedEvent.GetInvocationList
                    AddHandler Result.OptionTemporaryValueChanged, TryCast(H, OptionValueChangedEventHandler)
                Next

                ' If we have the same parent as the event we cloned,
                ' we don't want one event copied so that the other
                ' can be used to remove the clone from the original
                ' parent.
                If Not Me.Parent Is Nothing Then
                    RemoveHandler Result.OptionTemporaryValueChanged, AddressOf Me.Parent.OptionTemporaryValueChangedReceived
                End If
            End If

            ' Temporary value changing.
            If Not Me.OptionTemporaryValueChangingEvent Is Nothing Then
                For Each H As [Delegate] In Me.OptionTemporaryValueChangingEvent.GetInvocationList
                    AddHandler Result.OptionTemporaryValueChanging, TryCast(H, OptionValueChangingEventHandler)
                Next

                ' If we have the same parent as the event we cloned,
                ' we don't want one event copied so that the other
                ' can be used to remove the clone from the original
                ' parent.
                If Not Me.Parent Is Nothing Then
                    RemoveHandler Result.OptionTemporaryValueChanging, AddressOf Me.Parent.OptionTemporaryValueChangingReceived
                End If
            End If

            ' Clone the children.
            Result._Children = New Dictionary(Of String, OptionSet)(Me._Children.Count)
            For Each Now As KeyValuePair(Of String, OptionSet) In Me._Children
                ' Child sets are cloned recursively, and AddOptionSet makes the clone their
                ' parent.
                Result.AddOptionSet(TryCast(Now.Value.Clone(), OptionSet))
            Next

            Return Result
        End Function

#Region "ICustomTypeDescriptor"
        ''' <summary>
        ''' Gets the collection of properties for this
        ''' instance of a component.
        ''' </summary>
        ''' <returns>A PropertyDescriptorCollection that represents
        ''' the properties for this component.</returns>
        Public Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
            Return Me.GetProperties(New Attribute() {})
        End Function
        ''' <summary>
        ''' Gets the collection of properties for this
        ''' instance of a component.
        ''' </summary>
        ''' <param name="attributes">An array of type Attribute
        ''' that is used as a filter.</param>
        ''' <returns>A PropertyDescriptorCollection that represents
        ''' the properties for this component instance that match
        ''' the given set of attributes.</returns>
        ''' <remarks>Yes, ignores attributes.</remarks>
        Public Function GetProperties(ByVal Attributes() As Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
            Dim SortedOptions() As PropertyDescriptor
            ' With no Options this is ReDim (0 To -1), a valid empty array, so the collection
            ' comes back empty.
            ReDim SortedOptions(0 To Me._Options.Count - 1)

            Dim I As Integer
            I = 0
            ' Descriptors follow the Options list, so their order is the dictionary's.
            For Each Now As [Option] In Me.Options
                SortedOptions(I) = New OptionDescriptor(Now)
                I += 1
            Next

            ' Create the descriptor collection.
            Dim Result As PropertyDescriptorCollection
            Result = New PropertyDescriptorCollection(SortedOptions)

            Return Result
        End Function

        ''' <summary>
        ''' Gets the default property of this OptionSet.
        ''' </summary>
        ''' <returns>The PropertyDescriptor that represents the
        ''' default property.</returns>
        Public Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
            Return New OptionDescriptor(Me._Default)
        End Function

        ''' <summary>
        ''' Gets the owner of the specified property.
        ''' </summary>
        ''' <param name="Descriptor">The PropertyDescriptor to 
        ''' find the owner of.</param>
        ''' <returns>The OptionSet that owns the given property, or
        ''' Nothing if the given descriptor is not an OptionDescriptor,
        ''' or the OptionSet doesn't have the given property.</returns>
        Public Function GetPropertyOwner(ByVal Descriptor As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
            If Descriptor Is Nothing Then
                ' The owner returned is the Option behind the descriptor, not this set. The
                ' property grid passes that Option as the component when it reads or writes the
                ' value. A missing or foreign descriptor gets the default Option, which may be
                ' Nothing.
                Return Me._Default
            End If

            Dim Now As OptionDescriptor
            Now = TryCast(Descriptor, OptionDescriptor)

            ' Return the default if we got something invalid.
            If Now Is Nothing Then
                Return Me._Default
            End If

            ' Return the owner.
            Return Now.Option
        End Function
#End Region

#Region "TypeDescriptor Pass-throughs"
        ''' <summary>
        ''' Gets a collection of custom attributes for this instance
        ''' of a component.
        ''' </summary>
        ''' <returns>An AttributeCollection containing the attributes for this object.</returns>
        Public Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
            ' Passing True tells TypeDescriptor to skip custom type descriptors. Without it the
            ' call would come back into this class and recurse without end, and the same holds for
            ' the other pass-throughs.
            Return TypeDescriptor.GetAttributes(Me, True)
        End Function

        ''' <summary>
        ''' Gets the class name of this instance of a component.
        ''' </summary>
        ''' <returns>The class name of the object, or null if the class
        ''' does not have a name.</returns>
        Public Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
            Return TypeDescriptor.GetClassName(Me, True)
        End Function

        ''' <summary>
        ''' Gets the name of this instance of a component.
        ''' </summary>
        ''' <returns>The name of the object, or null if the object
        ''' does not have a name.</returns>
        Public Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
            Return TypeDescriptor.GetComponentName(Me, True)
        End Function

        ''' <summary>
        ''' Gets a type converter for this instance of a component.
        ''' </summary>
        ''' <returns>A TypeConverter that is the converter for this
        ''' object, or a null reference (Nothing in Visual Basic) 
        ''' if there is no TypeConverter for this object.</returns>
        Public Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
            Return TypeDescriptor.GetConverter(Me, True)
        End Function

        ''' <summary>
        ''' Gets the default event for this instance of a component.
        ''' </summary>
        ''' <returns>An EventDescriptor that represents the default
        ''' event for this object, or a null reference
        ''' (Nothing in Visual Basic) if this object does not
        ''' have events.</returns>
        Public Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
            Return TypeDescriptor.GetDefaultEvent(Me, True)
        End Function

        ''' <summary>
        ''' Gets an editor of the specified type for this 
        ''' instance of a component.
        ''' </summary>
        ''' <param name="editorBaseType">A Type that 
        ''' represents the editor for this object.</param>
        ''' <returns>An Object of the specified type that
        ''' is the editor for this object, or a null reference
        ''' (Nothingin Visual Basic) if the editor cannot
        ''' be found.</returns>
        Public Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
            Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
        End Function

        ''' <summary>
        ''' Gets the events for this instance of a component.
        ''' </summary>
        ''' <param name="attributes">An array of type System.Attribute
        ''' that is used as a filter.</param>
        ''' <returns>An EventDescriptorCollection that represents
        ''' the filtered events for this specific instance of a
        ''' component.</returns>
        Public Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, attributes, True)
        End Function

        ''' <summary>
        ''' Gets the events for this instance of a component.
        ''' </summary>
        ''' <returns>An EventDescriptorCollection that represents
        ''' the events for this instance of a component.</returns>
        Public Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, True)
        End Function
#End Region

#Region "Option Event Passthroughs"
        ''' <summary>
        ''' Signals that an Option value has changed.
        ''' </summary>
        ''' <param name="Sender">The Option that changed value.</param>
        ''' <param name="e">Information about the event.</param>
        Friend Sub OptionValueChangedReceived(ByVal Sender As Object, ByVal e As OptionValueChangedEventArgs)
            ' Simply signal.
            Me.OnOptionValueChanged(Sender, e)
        End Sub

        ''' <summary>
        ''' Signals that an Option value is changing.
        ''' </summary>
        ''' <param name="Sender">The Option changing value.</param>
        ''' <param name="e">Information about the event.</param>
        Friend Sub OptionValueChangingReceived(ByVal Sender As Object, ByVal e As OptionValueChangingEventArgs)
            ' Simply signal.
            Me.OnOptionValueChanging(Sender, e)
        End Sub

        ''' <summary>
        ''' Signals that an Option temporary value has changed.
        ''' </summary>
        ''' <param name="Sender">The Option that changed temporary value.</param>
        ''' <param name="e">Information about the event.</param>
        Friend Sub OptionTemporaryValueChangedReceived(ByVal Sender As Object, ByVal e As OptionValueChangedEventArgs)
            ' Simply signal.
            Me.OnOptionTemporaryValueChanged(Sender, e)
        End Sub

        ''' <summary>
        ''' Signals that an Option's temporary value is changing.
        ''' </summary>
        ''' <param name="Sender">The Option changing temporary value.</param>
        ''' <param name="e">Information about the event.</param>
        Friend Sub OptionTemporaryValueChangingReceived(ByVal Sender As Object, ByVal e As OptionValueChangingEventArgs)
            ' Simply signal.
            Me.OnOptionTemporaryValueChanging(Sender, e)
        End Sub
#End Region

    End Class
End Namespace
