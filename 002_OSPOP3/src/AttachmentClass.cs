using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace OSPOP3
{
    /// <summary>
    /// COM class created from its CLSID. Calls are forwarded to the component by the runtime.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    [Guid("B45B1665-7B42-4D3B-B9FB-B0C5C8BA7F40")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class AttachmentClass : _Attachment, Attachment
    {
        /// <summary>
        /// The result comes back as a VARIANT, surfaced as object.
        /// </summary>
        [DispId(1610809378)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object Save([In][MarshalAs(UnmanagedType.BStr)] string FILE_Name);
    }
}
