using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace OSPOP3
{
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    [Guid("0A5316F9-83AB-4B2B-B03D-52DD2714E7CD")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class MessageClass : _Message, Message
    {
        /// <summary>
        /// Same DispId as Save on the message interface, so both reach one component method.
        /// </summary>
        [DispId(1610809375)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object Save([In][MarshalAs(UnmanagedType.BStr)] string FILE_Name);
    }
}
