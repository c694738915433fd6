Imports System.Runtime.InteropServices ' For ComImport, InterfaceType

'Expose Object Safety to an ActiveX DLL
'This interface definition is intended as a convenience.
'Create an IDL file to expose the same interface to non-VB objects.
<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("CB5BDC81-93C1-11CF-8F20-00805F2CD064")> _
Friend Interface IObjectSafety
    ''' <summary>
    ''' ComImport with this GUID binds to the COM IObjectSafety interface, whose vtable follows
    ''' declaration order, so keep members in this order.
    ''' </summary>
    Sub GetInterfaceSafetyOptions(ByRef riid As Guid, ByRef pdwSupportedOptions As Integer, ByRef pdwEnabledOptions As Integer)
    Sub SetInterfaceSafetyOptions(ByRef riid As Guid, ByVal dwOptionsSetMask As Integer, ByVal dwEnabledOptions As Integer)
End Interface
