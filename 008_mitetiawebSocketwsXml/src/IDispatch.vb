Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Reflection

''' <summary>
''' This interface provides access to properties and methods exposed by an Automation object.
''' The name IDispatch is short for "Interface of a Dispatch
''' Type." The IDispatch interface is for COM programming languages
''' or object browsers that do not use a virtual function table. For OLE Automation
''' controllers that do use the interface pointer to the object's VFT,
''' IDispatch provides no advantages. For OLE Automation
''' objects, on the other hand, IDispatch is usually
''' implemented so that the object exposes its member information without requiring
''' a special browser or other means. Automation clients use IDispatch
''' only if the object's vtable is not available to them.
''' <para>The text below is directly quoted from the Platform SDK documentation.</para></summary>
<ComImport()> <Guid("00020400-0000-0000-C000-000000000046")> <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> Public Interface IDispatch
    ''' <param name="Count"> [out]  Pointer to the location where the number of type information
    ''' interfaces provided by the object is to be returned.
    ''' </param>
    ''' <summary  >
    ''' Retrieves the number of type information interfaces that an object provides (either 0 or 1)
    ''' </summary>
    <PreserveSig()>
    Function GetTypeInfoCount(ByRef Count As Integer) As Integer
    ''' <param name="iTInfo"> [in]    Type information to return (always 0 for the first interface `ITypeInfo')
    ''' </param>
    ''' <param name="lcid"> [in]    Locale identifier for the type information (ignored)
    ''' </param>
    ''' <param name="typeInfo"> [out]
    ''' </param>
    ''' <summary  >
    ''' Retrieves the type information for an object, or specifies whether the object supports type
    ''' information.
    ''' </summary>
    ''' <remarks  >
    ''' This method exposes an object's type information. The type information interface provides the
    ''' standard way of exposing the object's methods, properties, and events and the parameters for
    ''' each method and property.
    ''' </remarks>
    <PreserveSig()>
    Function GetTypeInfo(<MarshalAs(UnmanagedType.U4)> ByVal iTInfo As Integer, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer, ByRef typeInfo As ITypeInfo) As Integer
    ''' <param name="riid"> [in]    Reserved for future use. Must be IID_NULL
    ''' </param>
    ''' <param name="rgsNames"> [in]    Passed-in array of names to be mapped
    ''' </param>
    ''' <param name="cNames"> [in]    Count of the names to be mapped
    ''' </param>
    ''' <param name="lcid"> [in]    Locale context in which to interpret the names
    ''' </param>
    ''' <param name="rgDispId"> [out]    Caller-allocated array each element of which contains an identifier
    ''' (ID) corresponding to one of the names passed in the rgszNames array. The first element represents
    ''' the member name. The subsequent elements represent each of the member's parameters.
    ''' </param>
    ''' <summary  >
    ''' Maps a single member and an optional set of argument names to a corresponding set of integer
    ''' DISPIDs, which can be used on subsequent calls to Invoke.
    ''' </summary>
    <PreserveSig()>
    Function GetIDsOfNames(ByRef riid As Guid, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPWStr)> ByVal rgsNames() As [String],
                           ByVal cNames As Integer, ByVal lcid As Integer, <MarshalAs(UnmanagedType.LPArray)> ByVal rgDispId() As Integer) As Integer
    ''' <param name="dispIdMember"> [in]    Identifier of the member
    ''' </param>
    ''' <param name="riid"> [in]    Reserved for future use. Must be IID_NULL
    ''' </param>
    ''' <param name="lcid"> [in]    Locale context in which to interpret the arguments
    ''' </param>
    ''' <param name="wFlags"> [in]    Flags describing the context of the call
    ''' </param>
    ''' <param name="pDispParams"> [in]    Pointer to a DISPPARAMS structure containing the legal types and
    ''' values for the arguments, the IDs for named arguments, and the number of arguments
    ''' </param>
    ''' <param name="pVarResult"> [out]    Pointer to the location where the result is to be stored
    ''' </param>
    ''' <param name="pExcepInfo"> [out]    Pointer to a structure containing exception information
    ''' </param>
    ''' <param name="pArgErr"> [out]    Index of the first argument that has an error
    ''' </param>
    ''' <summary  >
    ''' Provides access to properties and methods exposed by an object.
    ''' </summary>
    ''' <remarks  >
    ''' Use the Invoke method to access the members of an Automation object through an IDispatch
    ''' interface. Member IDs and parameter IDs are passed in as DISPIDs.
    ''' </remarks>
    <PreserveSig()>
    Function Invoke(ByVal dispIdMember As Integer, ByRef riid As Guid, ByVal lcid As UInteger,
                    ByVal wFlags As UShort, ByRef pDispParams As ComTypes.DISPPARAMS,
                    ByRef pVarResult As [Object],
                    ByRef pExcepInfo As ComTypes.EXCEPINFO,
                    ByVal pArgErr As IntPtr()) As Integer
End Interface

''' <summary>Provides a simple description of the method of a type.</summary>
Public Structure MethodInformation
    ''' <summary>The name of the method.</summary>
    Public m_strName As String

    ''' <summary>Get or sets the short description of this method.</summary>
    Public m_strDocumentation As String

    '''<summary>Gets or sets the kind of the member (almost always Method)</summary>
    Public m_method_type As MethodType
End Structure

''' <summary>Specifies the kind of a member.</summary>
Public Enum MethodType
    Method
    Property_Getter
    Property_Putter
    Property_PutRef  'Used for COM-interop "Set or Let" methods
End Enum
