' Stands in for the capture host's interop library, which can't be had here: the setup and
' runtime data of a batch as elements of its XML, handed out as real COM objects so that
' callers can release them with Marshal.ReleaseComObject.

<ComImport, Guid("6C1F3A52-8E47-4B0D-9D21-5A7E0C4B9F13"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ACDataElement
    Function FindChildElementByName(name As String) As ACDataElement
    Function FindChildElementsByName(name As String) As ACDataElementCollection
    Function FindChildElementByAttribute(elementName As String, attributeName As String, value As String) As ACDataElement
    Property AttributeValue(name As String) As String
End Interface

<ComImport, Guid("A4D8E2B7-1C93-4F6A-B05E-72C9D3F18E64"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ACDataElementCollection
    Function Item(index As Integer) As ACDataElement
    Function GetEnumerator() As IEnumerator
End Interface

''' <summary>
''' Makes the COM objects: a block whose first word points at a table of its interface's
''' methods and whose second holds its reference count. The methods work on the XML element,
''' or list of elements, that the block stands for; a lookup that finds nothing fails.
''' </summary>
Friend Module ComObjects
    Private Const E_FAIL As Integer = &H80004005
    Private Const E_NOINTERFACE As Integer = &H80004002
    Private ReadOnly IID_IUnknown As New Guid("00000000-0000-0000-C000-000000000046")
    Private Delegate Function Unknown(this As IntPtr) As Integer
    Private Delegate Function Query(this As IntPtr, ByRef iid As Guid, ByRef result As IntPtr) As Integer
    Private Delegate Function ByName(this As IntPtr, <MarshalAs(UnmanagedType.BStr)> name As String, ByRef result As IntPtr) As Integer
    Private Delegate Function ByAttribute(this As IntPtr, <MarshalAs(UnmanagedType.BStr)> elementName As String, <MarshalAs(UnmanagedType.BStr)> attributeName As String, <MarshalAs(UnmanagedType.BStr)> value As String, ByRef result As IntPtr) As Integer
    Private Delegate Function Setter(this As IntPtr, <MarshalAs(UnmanagedType.BStr)> name As String, <MarshalAs(UnmanagedType.BStr)> value As String) As Integer
    Private Delegate Function ByIndex(this As IntPtr, index As Integer, ByRef result As IntPtr) As Integer
    Private Delegate Function NoArgument(this As IntPtr, ByRef result As IntPtr) As Integer

    ' The finalizer thread may release objects while the caller makes new ones.
    Private ReadOnly Targets As New Concurrent.ConcurrentDictionary(Of IntPtr, Object)
    Private ReadOnly Kept As New List(Of [Delegate])
    Private ReadOnly ElementMethods As IntPtr = Table(New ByName(AddressOf FindChild), New ByName(AddressOf FindChildren),
        New ByAttribute(AddressOf FindByAttribute), New ByName(AddressOf GetValue), New Setter(AddressOf SetValue))
    Private ReadOnly CollectionMethods As IntPtr = Table(New ByIndex(AddressOf Item), New NoArgument(AddressOf Enumerate))

    Friend Function Element(target As XmlElement) As ACDataElement
        Dim this = Wrap(target)
        Element = Marshal.GetObjectForIUnknown(this)
        Marshal.Release(this)
    End Function

    Private Function Table(ParamArray methods() As [Delegate]) As IntPtr
        Dim all = New [Delegate]() {New Query(AddressOf QueryInterface), New Unknown(AddressOf AddRef), New Unknown(AddressOf Release)}.Concat(methods).ToList()
        Kept.AddRange(all)
        Table = Marshal.AllocHGlobal(IntPtr.Size * all.Count)
        For i = 0 To all.Count - 1
            Marshal.WriteIntPtr(Table, i * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(all(i)))
        Next
    End Function

    Private Function Wrap(target As Object) As IntPtr
        Wrap = Marshal.AllocHGlobal(IntPtr.Size * 2)
        Marshal.WriteIntPtr(Wrap, If(TypeOf target Is XmlElement, ElementMethods, CollectionMethods))
        Marshal.WriteInt32(Wrap, IntPtr.Size, 1)
        Targets(Wrap) = target
    End Function

    Private Function QueryInterface(this As IntPtr, ByRef iid As Guid, ByRef result As IntPtr) As Integer
        Dim oInterface = If(TypeOf Targets(this) Is XmlElement, GetType(ACDataElement), GetType(ACDataElementCollection))
        If iid <> IID_IUnknown And iid <> oInterface.GUID Then result = IntPtr.Zero : Return E_NOINTERFACE
        result = this
        AddRef(this)
        Return 0
    End Function

    Private Function AddRef(this As IntPtr) As Integer
        AddRef = Marshal.ReadInt32(this, IntPtr.Size) + 1
        Marshal.WriteInt32(this, IntPtr.Size, AddRef)
    End Function

    Private Function Release(this As IntPtr) As Integer
        Release = Marshal.ReadInt32(this, IntPtr.Size) - 1
        Marshal.WriteInt32(this, IntPtr.Size, Release)
        If Release = 0 Then Targets.TryRemove(this, Nothing) : Marshal.FreeHGlobal(this)
    End Function

    ' Hands out what a lookup found: a string as a BSTR, an element or list as a new object.
    Private Function Answer(ByRef result As IntPtr, found As Object) As Integer
        If found Is Nothing Then Return E_FAIL
        result = If(TypeOf found Is String, Marshal.StringToBSTR(found), Wrap(found))
        Return 0
    End Function

    Private Function Children(this As IntPtr, name As String) As List(Of XmlElement)
        Return CType(Targets(this), XmlElement).ChildNodes.OfType(Of XmlElement).Where(Function(e) e.Name = name).ToList()
    End Function

    Private Function FindChild(this As IntPtr, name As String, ByRef result As IntPtr) As Integer
        Return Answer(result, Children(this, name).FirstOrDefault())
    End Function

    Private Function FindChildren(this As IntPtr, name As String, ByRef result As IntPtr) As Integer
        Return Answer(result, Children(this, name))
    End Function

    Private Function FindByAttribute(this As IntPtr, elementName As String, attributeName As String, value As String, ByRef result As IntPtr) As Integer
        Return Answer(result, Children(this, elementName).Find(Function(e) e.GetAttribute(attributeName) = value))
    End Function

    Private Function GetValue(this As IntPtr, name As String, ByRef result As IntPtr) As Integer
        Return Answer(result, CType(Targets(this), XmlElement).GetAttributeNode(name)?.Value)
    End Function

    Private Function SetValue(this As IntPtr, name As String, value As String) As Integer
        CType(Targets(this), XmlElement).SetAttribute(name, value)
        Return 0
    End Function

    Private Function Item(this As IntPtr, index As Integer, ByRef result As IntPtr) As Integer
        Return Answer(result, CType(Targets(this), List(Of XmlElement)).ElementAtOrDefault(index - 1))
    End Function

    Private Function Enumerate(this As IntPtr, ByRef result As IntPtr) As Integer
        result = Marshal.GetIUnknownForObject(CType(Targets(this), List(Of XmlElement)).Select(AddressOf Element).GetEnumerator())
        Return 0
    End Function
End Module
