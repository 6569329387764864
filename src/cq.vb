' Walks an object graph by reflection to write it out or read it back, and separately provides a
' screen cursor moved by mouse or thumbsticks. Both Write and Read go through Process, which
' records the direction, filter and root object, then hands off to SerializeValue. SerializeValue
' recurses over the graph: a null flag for classes and Nullable types, DateTime as ticks, enums by
' name, primitives directly, arrays and IList types as a count followed by items, and attributed
' composites field by field. Derived classes supply the actual storage through WriteValue and
' ReadValue, and every step is framed by a push and pop on _contextStack. Cursor clamps its point
' to the window, follows mouse moves or stick deflection on each game update, and draws a texture
' there.
Imports System.Reflection

Partial Friend MustInherit Class ObjectSerializer(Of T0)
#Region "Properties"
    ''' <summary>
    ''' When True, each composite type that SerializeValue cannot handle appends a warning line to
    ''' UnsupportedLog; this class never clears the log.
    ''' </summary>
    Public ReportUnsupported As Boolean = True
    Public UnsupportedLog As String = String.Empty
    ''' <summary>
    ''' Holds the filter for one Process call; a non-Nothing value means a walk is in progress,
    ''' which Process uses to refuse a nested call.
    ''' </summary>
    Protected _currentValue As T0
    Private _currentObject As Object
    Protected _contextStack As UndoStack
    Private _mode As Direction
    ''' <summary>
    ''' Membership is an exact type match. Enums and DateTime are not in this list and get their own
    ''' branches in SerializeValue.
    ''' </summary>
    Protected _primitiveTypes As New List(Of Type) From {GetType(Boolean), GetType(SByte), GetType(Short), GetType(UShort), GetType(Integer), GetType(UInteger),
                                                        GetType(Long), GetType(ULong), GetType(Single), GetType(Double), GetType(Char), GetType(String), GetType(Byte)}
#End Region

    Protected MustOverride Sub WriteValue(ByVal value As Object)
    Protected MustOverride Function ReadValue(ByVal t As Type) As Object

    Public Sub New()
        ' OnContextChanged is handed to the stack as its callback; here it does nothing unless a
        ' derived class overrides it.
        _contextStack = New UndoStack(AddressOf OnContextChanged)
    End Sub

    Protected Overridable Sub OnContextChanged(ByVal previous As TreeNode, ByVal current As TreeNode)

    End Sub

    Protected Shared Function HasAttribute(ByVal field As FieldInfo, ByVal attributeType As Type) As Boolean
        Dim attributes As Object() = field.GetCustomAttributes(attributeType, True)
        ' Requires exactly one matching attribute, inherited ones included; none or several both
        ' give False.
        Return attributes.Length = 1
    End Function

    ''' <summary>
    ''' Get type's XML-handling flag, if it has one
    ''' </summary>
    Protected Shared Function GetContractMode(ByVal t As Type) As System.Nullable(Of Priority)
        ' Only the first TypeIdAttribute found is used, and its GetTypeId value becomes the
        ' Priority that IsFieldIncluded tests each field against.
        Dim attributes As Object() = t.GetCustomAttributes(GetType(TypeIdAttribute), True)
        If attributes.Length = 0 Then
            Return Nothing
        Else
            Return New System.Nullable(Of Priority)(CType(attributes(0), TypeIdAttribute).GetTypeId())
        End If
    End Function

    ''' <summary>
    ''' Get whether or not the given field should be serialized.
    ''' </summary>
    Protected Shared Function IsFieldIncluded(ByVal field As FieldInfo, ByVal mode As Priority) As Boolean
        ' MarkedFields takes only fields carrying MarkerAttribute, and UnmarkedFields only fields
        ' without it; any other Priority value excludes every field.
        Dim marked = HasAttribute(field, GetType(MarkerAttribute))

        If mode = Priority.MarkedFields AndAlso marked Then Return True
        If mode = Priority.UnmarkedFields AndAlso Not marked Then Return True

        Return False
    End Function

    Protected Function GetMode() As Direction
        Return _mode
    End Function

    Protected Function GetCurrentObject() As Object
        Return _currentObject
    End Function

    Private Sub Process(ByVal mode As Direction, ByRef instance As Object, ByVal filter As T0)
        ' A root object is required even for Read, because the walk starts from its runtime type
        ' and fills it in place.
        If instance Is Nothing OrElse filter Is Nothing Then Throw New ArgumentException(New System.Resources.ResourceManager("Coniclysm.LOCStrings", GetType(LocalizedText).Assembly).GetString("XmlLoadException4"))
        ' A second Write or Read while one is still running, for example one started from inside
        ' WriteValue, is refused rather than mixing two walks.
        If _currentValue IsNot Nothing Then
            Throw New InvalidOperationException(New System.Resources.ResourceManager("Coniclysm.LOCStrings", GetType(LocalizedText).Assembly).GetString("XmlLoadException2"))
        End If

        Dim instanceType As Type = instance.GetType()

        _mode = mode
        _currentValue = filter
        _currentObject = instance

        Try
            OnBeginWrite()
            ' The root is pushed as the outermost context before any value is visited.
            _contextStack.PushValue(instance)


            ' A root type that IsSupportedType rejects is skipped silently: nothing is written or
            ' read and no log line is added.
            If IsSupportedType(instanceType) Then SerializeValue(instanceType, instance)

            _contextStack.ClearSingle()
        Finally
            ' wipe out the state fields so they don't hurt anything
            _contextStack.GetItems().Clear()
            ' Because this sits in Finally, OnEndWrite runs after a failed walk too, and in Read
            ' mode as well, so the serializer is ready for the next call.
            OnEndWrite()
            _currentValue = Nothing
            _currentObject = Nothing
        End Try
    End Sub

    Public Sub Write(ByVal instance As Object, ByVal filter As T0)
        Process(Direction.Write, instance, filter)
    End Sub

    ''' <summary>
    ''' Convenience method that's always intended to be overridden in derived classes
    ''' </summary>
    Protected Overridable Sub OnBeginWrite()

    End Sub

    ''' <summary>
    ''' Convenience method that's always intended to be overridden in derived classes
    ''' </summary>
    Protected Overridable Sub OnEndWrite()

    End Sub

    ''' <summary>
    ''' Basic read-write code based purely on the type of object only
    ''' </summary>
    Public Overridable Function IsSupportedType(ByVal t As Type) As Boolean
        ' if it's a simple type
        If Me.IsPrimitive(t) Then Return True
        ' DateTime is accepted separately: it is not in _primitiveTypes, has no contract attribute
        ' and is no IList. Enums are not accepted here, so an enum passed as the root is skipped,
        ' although enum fields are handled by SerializeValue.
        If t Is GetType(DateTime) Then Return True

        ' if it's array
        If Me.IsCollectionOrNested(t) Then Return True
        ' if it's a composite object
        If GetContractMode(t) IsNot Nothing Then Return True

        ' ok, I can't puzzle out what type it is
        Return False
    End Function

    Protected Function IsPrimitive(ByVal t As Type) As Boolean
        Return _primitiveTypes.Contains(t)
    End Function

    Protected Function IsCollectionOrNested(ByVal t As Type) As Boolean
        ' Only arrays and IList types count as collections; String implements no IList, so it
        ' stays Scalar.
        Return GetCollectionKind(t) <> CollectionKind.Scalar
    End Function

    ' returns "false" if a composite type has no contract attribute. "True" in all other cases.
    ' if that happens and ReportUnsupported = true, a comment is appended to UnsupportedLog.
    Protected Function SerializeValue(ByVal t As Type, ByRef instance As Object) As Boolean
        ' Instance is ByRef so that on Read each branch can swap in the value it produced, and the
        ' caller then stores that value back into its field, element or root.
        Dim result As Boolean = True

        ' special case: This has to be handled way up here because "object"
        ' as a type has just a little more relevance than a standard "ignorable" type
        Dim isNull As Boolean = False
        ' Classes and Nullable types get a Boolean flag ahead of their data. For example, a String
        ' field writes False and then its text, while an Integer field writes only its value.
        If Me.IsNullable(t) Then SerializeNullFlag(t, instance, isNull)

        If Not isNull Then
            ' First, basic logic
            ' if it's a simple type
            Dim type_style As CollectionKind = GetCollectionKind(t)
            If t Is GetType(DateTime) Then
                If GetMode() = Direction.Write Then
                    ' Stored as a Long of ticks, so the DateTime read back is built from ticks
                    ' alone and does not carry the original Kind.
                    WriteValue(CType(CType(instance, DateTime).Ticks, Long))
                Else
                    instance = New DateTime(Me.ReadAs(Of Long)())
                End If
            ElseIf t.IsEnum Then
                If GetMode() = Direction.Write Then
                    ' Enums travel by member name through ToString and Enum.Parse, so renaming a
                    ' member changes what is written and what can be read.
                    WriteValue(instance.ToString)
                Else
                    instance = System.Enum.Parse(t, Me.ReadAs(Of String)())
                End If
            ElseIf Me.IsPrimitive(t) Then
                If GetMode() = Direction.Write Then
                    WriteValue(instance)
                Else
                    instance = ReadValue(t)
                End If

            ElseIf type_style <> CollectionKind.Scalar Then
                ' if it's array
                Dim listValue As System.Collections.IList = CType(instance, System.Collections.IList)
                ' The count gets its own context, pushed and popped around just that value, and
                ' the items are visited after it is popped.
                _contextStack.Push(New NamedProcessor())

                Dim count As Integer
                If GetMode() = Direction.Write Then
                    WriteValue(listValue.Count)
                    count = listValue.Count
                Else
                    count = Me.ReadAs(Of Integer)()
                End If

                _contextStack.Pop()

                If GetMode() = Direction.Read Then
                    Select Case type_style
                        Case CollectionKind.Array

                            Dim arrayValue As Array = CType(instance, Array)
                            ' An existing array of the right length is reused so its items can be
                            ' filled in place. Otherwise a new one of the element type is made;
                            ' for example, reading a count of 3 into a 5-element array replaces it
                            ' with a new 3-element array.
                            If arrayValue Is Nothing OrElse arrayValue.Length <> count Then
                                arrayValue = Array.CreateInstance(t.GetElementType, count)
                            End If

                            For i As Integer = 0 To count - 1
                                _contextStack.Push(New IndexedToken(i))
                                ' Existing elements are passed down so nested objects are filled
                                ' in place, and missing non-primitive ones are created first.
                                Dim obj = GetOrCreateItem(arrayValue, i)
                                SerializeValue(t.GetElementType, obj)
                                arrayValue.SetValue(obj, i)
                                _contextStack.Pop()
                            Next

                            ' we don't modify in place for arrays
                            instance = arrayValue

                        Case CollectionKind.UserList

                            If listValue Is Nothing Then
                                ' Building a missing list needs a public parameterless
                                ' constructor, since GetConstructor with an empty type list finds
                                ' only that one.
                                listValue = CType(t.GetConstructor(New Type(-1) {}).Invoke(New Object(-1) {}), System.Collections.IList)
                            Else
                                ' Because the list is emptied first, at step i it holds exactly i
                                ' items, so GetOrCreateItem never finds an existing item. Each
                                ' element is created anew, or left as Nothing for primitives.
                                listValue.Clear()
                            End If

                            For i As Integer = 0 To count - 1
                                _contextStack.Push(New IndexedToken(i))
                                Dim obj = GetOrCreateItem(listValue, i)
                                SerializeValue(t.GetGenericArguments(0), obj)
                                listValue.Add(obj) ' will this work? We assume that "Clear" worked
                                _contextStack.Pop()
                            Next

                            ' we don't modify in place for user lists
                            instance = listValue

                    End Select
                Else
                    If instance Is Nothing Then Throw New ArgumentException(New System.Resources.ResourceManager("Coniclysm.LOCStrings", GetType(LocalizedText).Assembly).GetString("XmlLoadException"))

                    ' writing: walk the existing items
                    For i As Integer = 0 To count - 1
                        _contextStack.Push(New IndexedToken(i))
                        Dim obj = listValue.Item(i)
                        ' The element type comes from the collection's runtime type, not from t,
                        ' and each element is written as that element type rather than as its own
                        ' runtime type.
                        SerializeValue(Me.GetItemType(listValue), obj)
                        _contextStack.Pop()
                    Next
                End If

                ' if it's a composite object
            ElseIf type_style = CollectionKind.Scalar Then
                ' Composites are only filled, never created, at this level. On Read, a reference
                ' field that is currently Nothing but flagged as present reaches this point and
                ' throws.
                If instance Is Nothing Then Throw New ArgumentException(New System.Resources.ResourceManager("Coniclysm.LOCStrings", GetType(LocalizedText).Assembly).GetString("XmlLoadException"))

                Dim composite_flag As System.Nullable(Of Priority) = GetContractMode(t)
                If composite_flag IsNot Nothing Then
                    ' Use the members
                    Dim fields() As FieldInfo = t.GetFields(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.NonPublic)
                    For i As Integer = 0 To fields.Length - 1
                        If IsFieldIncluded(fields(i), composite_flag.Value) Then
                            _contextStack.Push(New FieldKey(fields(i)))
                            If GetMode() = Direction.Write Then
                                Dim fieldValue = fields(i).GetValue(instance)
                                SerializeValue(fields(i).FieldType, fieldValue)
                            Else
                                ' Reading starts from the field's current value, so nested
                                ' composites and reused arrays are filled in place, and the result
                                ' is then stored back.
                                Dim fieldValue = fields(i).GetValue(instance)
                                SerializeValue(fields(i).FieldType, fieldValue)
                                ' A boxed value type goes in as ValueType: as Object, Visual Basic copies it.
                                If TypeOf instance Is ValueType Then fields(i).SetValue(DirectCast(instance, ValueType), fieldValue) Else fields(i).SetValue(instance, fieldValue)
                            End If
                            _contextStack.Pop()
                        End If
                    Next
                Else
                    If ReportUnsupported Then
                        ' Formatted as an XML comment line. A line is added each time an
                        ' unsupported value is met, so the same type can appear many times.
                        UnsupportedLog &= vbCrLf & "<!-- Loader warns: No loader or class attributes set for type """ & t.Name & """ -->"
                    End If
                    ' False is the only failure signal, and the recursive calls in this class
                    ' discard it.
                    result = False
                End If
            End If
        End If

        Return result
    End Function

    ' kind of hacky, but its a special case to check here. This doesn't fire warnings ever.
    Protected Overridable Sub SerializeNullFlag(ByVal t As Type, ByRef instance As Object, ByRef isNull As Boolean)
        ' The flag is written or read inside its own NullScope context, pushed and popped around
        ' just this Boolean.
        _contextStack.Push(New NullScope())
        If GetMode() = Direction.Write Then
            isNull = instance Is Nothing
            WriteValue(isNull)
        Else
            isNull = Me.ReadAs(Of Boolean)()
            ' On Read, a True flag sets instance to Nothing and SerializeValue then skips the
            ' value entirely, so a field that held an object before is cleared.
            If isNull Then instance = Nothing
        End If
        _contextStack.Pop()
    End Sub

    ' array-specific data reading
    Private Function GetOrCreateItem(ByVal items As System.Collections.IList, ByVal index As Integer) As Object
        ' first, get the type, then optionally the item if it exists
        Dim item_type As Type = GetItemType(items)
        ' Non-Nothing items are returned as they are. For example, while reading count 5 into an
        ' existing 5-element array, element 2 is taken and filled in place.
        If index < items.Count AndAlso items(index) IsNot Nothing Then
            Return items(index)
        End If

        ' in this case, if we're writing into it and the object doesn't exist, we can't write anything back. Else, we're loading. We make the item if needed.
        If IsPrimitive(item_type) Then Return Nothing
        Return CreateItem(item_type)
    End Function

    Private Function CreateItem(ByVal t As Type) As Object
        ' This overload finds only a public parameterless constructor. Structs have none here,
        ' hence the Activator fallback, which yields the default value.
        Dim constr As ConstructorInfo = t.GetConstructor(New Type(-1) {})
        If constr Is Nothing Then
            ' Check if its really a value type, and if so try to create it
            If t.IsValueType Then
                Return Activator.CreateInstance(t)
            Else
                Throw New ArgumentException(New System.Resources.ResourceManager("Coniclysm.LOCStrings", GetType(LocalizedText).Assembly).GetString("XmlLoadException8") & t.Name & New System.Resources.ResourceManager("Coniclysm.LOCStrings", GetType(LocalizedText).Assembly).GetString("XmlLoadException9"))
            End If
        Else
            Return constr.Invoke(New Object(-1) {})
        End If
    End Function

    ' for any given object, get the element type.
    ' if its an array, its the GetElementType;
    ' if its a user list, its the GenericArguments(0);
    Private Function GetItemType(ByVal item As Object) As Type
        Dim item_type As Type = item.GetType()

        ' Takes the collection itself rather than its type; passing any non-collection object
        ' throws.
        Select Case GetCollectionKind(item_type)
            Case CollectionKind.Array
                Return item_type.GetElementType
            Case CollectionKind.UserList
                Return item_type.GetGenericArguments(0)
            Case Else
                Throw New ArgumentException(New System.Resources.ResourceManager("Coniclysm.LOCStrings", GetType(LocalizedText).Assembly).GetString("XmlLoadException7") & item_type.ToString & New System.Resources.ResourceManager("Coniclysm.LOCStrings", GetType(LocalizedText).Assembly).GetString("XmlLoadException10"))
        End Select
    End Function

    Public Sub Read(ByRef instance As Object, ByVal filter As T0)
        Process(Direction.Read, instance, filter)
    End Sub

    Public Sub ReadInto(Of ReadType)(ByRef instance As ReadType, ByVal filter As T0)
        ' Boxing into Object lets Process replace the reference. For a value type, the box is
        ' converted back afterwards, so the caller sees the updated copy.
        Dim obj As Object = instance
        Read(obj, filter)
        instance = CType(obj, ReadType)
    End Sub

    Protected Function ReadAs(Of ReadType)() As ReadType
        ' The cast succeeds only if ReadValue returns something CType can convert to ReadType.
        Return CType(ReadValue(GetType(ReadType)), ReadType)
    End Function

    Protected Function GetCollectionKind(ByVal t As Type) As CollectionKind
        If t.IsArray Then Return CollectionKind.Array
        ' Looked up by the interface's full name, so any type implementing the non-generic IList,
        ' List(Of T) included, counts as UserList. Arrays implement IList too, which is why they
        ' are tested first.
        If t.GetInterface(GetType(System.Collections.IList).FullName) IsNot Nothing Then Return CollectionKind.UserList
        Return CollectionKind.Scalar
    End Function

    ' whether or not a value type is nullable
    Private Function IsNullable(ByVal t As Type) As Boolean
        ' Nullable(Of T) and every class type, arrays and String included, count as nullable;
        ' other value types do not, so they carry no null flag.
        If t.IsGenericType Then
            If t.GetGenericTypeDefinition().Equals(GetType(Nullable(Of ))) Then
                Return True
            End If
        End If

        Return t.IsClass
    End Function

    ''' <summary>
    ''' Whether a walk writes the values out or reads them back in.
    ''' </summary>
    Protected Enum Direction
        Read
        Write
    End Enum

    ''' <summary>
    ''' How GetCollectionKind sees a type: a single value, an array, or an IList.
    ''' </summary>
    Protected Enum CollectionKind
        Scalar
        Array
        UserList
    End Enum
End Class

''' <summary>
''' Screen pointer for one player that follows mouse moves or thumbstick deflection and stays inside
''' the game window. It registers update and content-loading callbacks with the game on creation and
''' removes them in its finalizer.
''' </summary>
Public NotInheritable Class Cursor

    Public Sub New(ByVal assign_screen As DebugDrawGame, ByVal useMouse As Boolean, ByVal assign_index As Microsoft.Xna.Framework.PlayerIndex, ByVal use_leftStick As Boolean, ByVal use_rightStick As Boolean)
        _game = assign_screen
        _playerIndex = assign_index
        _useMouse = useMouse
        _useLeftStick = use_leftStick
        _useRightStick = use_rightStick
        ' Mouse moves reach OnMouse only when useMouse is set. The sticks are polled on every
        ' update, and UpdateSticks checks the stick flags itself.
        If _useMouse Then _game.GetInput().Mouse.AddMoved(AddressOf OnMouse)

        _game.AddUpdating(AddressOf UpdateSticks)
        _game.AddContentLoading(AddressOf LoadContent)

        ' When content is already loaded, the load callback has already fired, so the texture is
        ' fetched now instead.
        If _game.IsContentLoaded() OrElse _game.IsEffectReady() Then LoadContent()
    End Sub
    Public Sub New(ByVal assign_screenpart As UiPanel, ByVal useMouse As Boolean, ByVal assign_index As Microsoft.Xna.Framework.PlayerIndex, ByVal use_leftStick As Boolean, ByVal use_rightStick As Boolean)
        Me.New(assign_screenpart.GetHost(), useMouse, assign_index, use_leftStick, use_rightStick)
        _panel = assign_screenpart
        ' Puts this cursor in the panel's slot for its player index, replacing any cursor already
        ' there.
        _panel.Slots(assign_index) = Me
    End Sub
    Public Sub New(ByVal assign_screen As DebugDrawGame, ByVal useMouse As Boolean, ByVal assign_index As Microsoft.Xna.Framework.PlayerIndex, ByVal use_leftStick As Boolean, ByVal use_rightStick As Boolean, ByVal useTexture As Microsoft.Xna.Framework.Graphics.Texture2D)
        Me.New(assign_screen, useMouse, assign_index, use_leftStick, use_rightStick)
        Texture = useTexture
    End Sub
    Public Sub New(ByVal assign_screenpart As UiPanel, ByVal useMouse As Boolean, ByVal assign_index As Microsoft.Xna.Framework.PlayerIndex, ByVal use_leftStick As Boolean, ByVal use_rightStick As Boolean, ByVal useTexture As Microsoft.Xna.Framework.Graphics.Texture2D)
        Me.New(assign_screenpart.GetHost(), useMouse, assign_index, use_leftStick, use_rightStick, useTexture)
        _panel = assign_screenpart
        _panel.Slots(assign_index) = Me
    End Sub
    Protected Overrides Sub Finalize()
        Try
            If _useMouse Then _game.GetInput().Mouse.RemoveMoved(AddressOf OnMouse)
            _game.RemoveUpdating(AddressOf UpdateSticks)
            _game.RemoveContentLoading(AddressOf LoadContent)
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    Private Sub LoadContent()
        ' A default texture is loaded only when none was supplied, so a texture set by the caller
        ' is kept.
        If Texture Is Nothing Then Texture = _game.Content.Load(Of Microsoft.Xna.Framework.Graphics.Texture2D)(("Textures/target_01"))
    End Sub

    ''' <summary>
    ''' Flag determining if the cursor follows its input
    ''' </summary>
    Private _enabled As Boolean = True

    ''' <summary>
    ''' Master flag to enable and disable the whole component
    ''' </summary>
    Private _visible As Boolean = True
    Public Function IsVisible() As Boolean
        Return _visible
    End Function
    Public Sub SetVisible(ByVal value As Boolean)
        _visible = value
    End Sub

    ''' <summary>
    ''' Returns _enabled only if _visible == true.
    ''' </summary>
    Public Function IsEnabled() As Boolean
        ' Hiding the cursor also stops it from following input, even while _enabled stays True.
        If _visible = False Then Return False
        Return _enabled
    End Function
    Public Sub SetEnabled(ByVal value As Boolean)
        _enabled = value
    End Sub

    Private _playerIndex As Microsoft.Xna.Framework.PlayerIndex
    Public Function GetPlayerIndex() As Microsoft.Xna.Framework.PlayerIndex
        Return _playerIndex
    End Function
    Public Sub SetPlayerIndex(ByVal value As Microsoft.Xna.Framework.PlayerIndex)
        _playerIndex = value
    End Sub

    Private _useMouse As Boolean = True
    Public _useLeftStick As Boolean = True
    Public _useRightStick As Boolean

    Private Sub UpdateSticks()
        If IsEnabled() = False Then Exit Sub
        Dim x As Single = 0
        Dim y As Single = 0
        If _useLeftStick Then
            x += Microsoft.Xna.Framework.Input.GamePad.GetState(_playerIndex).ThumbSticks.Left.X
            y += Microsoft.Xna.Framework.Input.GamePad.GetState(_playerIndex).ThumbSticks.Left.Y
        End If
        If _useRightStick Then
            x += Microsoft.Xna.Framework.Input.GamePad.GetState(_playerIndex).ThumbSticks.Right.X
            y += Microsoft.Xna.Framework.Input.GamePad.GetState(_playerIndex).ThumbSticks.Right.Y
        End If

        ' Each axis lies in -1 to 1 and the two sticks add up, so one fully deflected stick moves
        ' 10 pixels per update. For example, x = 0.55 gives Fix(5.5) = 5 pixels right. Y is
        ' subtracted because stick-up is positive while screen Y grows downward.
        If x <> 0 OrElse y <> 0 Then
            SetX(GetX() + CInt(Fix(x * 10)))
            SetY(GetY() - CInt(Fix(y * 10)))
        End If
    End Sub

    Private Sub OnMouse(ByVal e As MouseHub)
        If IsEnabled() = False Then Exit Sub
        ' Mouse input is also ignored while the owning panel is disabled or not updating; stick
        ' input has no panel check.
        If _panel IsNot Nothing AndAlso (_panel.IsEnabled() = False OrElse _panel.UpdatesEnabled = False) Then Exit Sub

        SetX(e.GetPosition().X)
        SetY(e.GetPosition().Y)
    End Sub

    Public Sub Draw(ByVal use_begin_end As Boolean)
        If IsVisible() = False Then Exit Sub
        If use_begin_end = True Then
            _game.ShapeBatch.Begin()
        End If
        ' Drawn at the texture's own size with its top-left corner at Position, so Texture must be
        ' set before Draw.
        _game.ShapeBatch.Draw(Texture, New Microsoft.Xna.Framework.Rectangle(GetPosition().X, GetPosition().Y, Texture.Width, Texture.Height), Microsoft.Xna.Framework.Graphics.Color.White)
        If use_begin_end = True Then
            _game.ShapeBatch.End()
        End If
    End Sub
    Public Texture As Microsoft.Xna.Framework.Graphics.Texture2D
    Private _game As DebugDrawGame
    Private _panel As UiPanel

    ''' <summary>
    ''' Writing this public field directly skips the clamping and mouse sync that SetPosition
    ''' applies.
    ''' </summary>
    Public Position As Microsoft.Xna.Framework.Point
    Public Function GetPosition() As Microsoft.Xna.Framework.Point
        Return Position
    End Function
    Public Sub SetPosition(ByVal value As Microsoft.Xna.Framework.Point)
        Position = value
        ' Clamped to 0 through ClientBounds.Width and 0 through Height, both ends included. For
        ' example, X = -4 becomes 0, and X = 900 in an 800-wide window becomes 800.
        If Position.X < 0 Then Position.X = 0
        If Position.Y < 0 Then Position.Y = 0
        If Position.X > _game.Window.ClientBounds.Width Then
            Position.X = _game.Window.ClientBounds.Width
        End If
        If Position.Y > _game.Window.ClientBounds.Height Then
            Position.Y = _game.Window.ClientBounds.Height
        End If
        ' The system mouse is moved to the clamped point so mouse and cursor stay together, even
        ' when the move came from a stick.
        If _useMouse AndAlso IsEnabled() Then Microsoft.Xna.Framework.Input.Mouse.SetPosition(Position.X, Position.Y)
    End Sub
    Public Function GetX() As Integer
        Return Position.X
    End Function
    Public Sub SetX(ByVal value As Integer)
        ' The field is changed first and then passed back through SetPosition, so every
        ' single-axis change is clamped and synced too.
        Position.X = value
        SetPosition(GetPosition())
    End Sub
    Public Function GetY() As Integer
        Return Position.Y
    End Function
    Public Sub SetY(ByVal value As Integer)
        Position.Y = value
        SetPosition(GetPosition())
    End Sub

End Class
