' Declares the delegate signature for a COM finger-enrollment event, with every parameter marked
' as input and the enroll number marshalled as a BSTR.
Imports WhatsAppSenderPro
Namespace Global.zkemkeeper

''' <summary>
''' TypeIdentifier makes this local declaration equivalent to the interop type sharing this GUID and
''' name.
''' </summary>
<Global.System.Runtime.InteropServices.TypeIdentifierAttribute("fe9ded34-e159-408e-8490-b720a5e632c7", "zkemkeeper._IZKEMEvents_OnEnrollFingerExEventHandler")>  _
Public Delegate Sub _IZKEMEvents_OnEnrollFingerExEventHandler(<Global.System.Runtime.InteropServices.InAttribute(), Global.System.Runtime.InteropServices.MarshalAsAttribute(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal EnrollNumber As String, <Global.System.Runtime.InteropServices.InAttribute()> ByVal FingerIndex As Integer, <Global.System.Runtime.InteropServices.InAttribute()> ByVal ActionResult As Integer, <Global.System.Runtime.InteropServices.InAttribute()> ByVal TemplateLength As Integer)

End Namespace
