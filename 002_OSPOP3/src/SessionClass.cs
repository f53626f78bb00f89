using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace OSPOP3
{
    /// <summary>
    /// ComSourceInterfaces names __Session as the event source that the provider's sinks implement.
    /// The name list ends with a double null as the attribute expects.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    [Guid("B9A75AF1-2AA7-4650-A0DB-787A2D00435D")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ComSourceInterfaces("OSPOP3.__Session\0\0")]
    public class SessionClass : _Session, Session, __Session_Event
    {
        /// <summary>
        /// Callers may leave out any of the four arguments.
        /// </summary>
        [DispId(1610809562)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public virtual extern bool OpenPOP3([In][Optional][MarshalAs(UnmanagedType.BStr)] string ServerName, [In][Optional] int PortNumber, [In][Optional][MarshalAs(UnmanagedType.BStr)] string Login, [In][Optional][MarshalAs(UnmanagedType.BStr)] string Password);

        [DispId(1610809563)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public virtual extern int GetMessageCount();

        [DispId(1610809564)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public virtual extern int GetMailboxSize();

        [DispId(1610809565)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern VBA.Collection GetMessageList();

        /// <summary>
        /// RemoveFromServer defaults to false, so a plain fetch leaves the message on the server.
        /// </summary>
        [DispId(1610809566)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Message GetMessage([In] int MessageId, [In] bool RemoveFromServer = false);

        [DispId(1610809567)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Message GetMessageHeaders([In] int MessageId, [In] int NumberOfLines = 0);

        [DispId(1610809568)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public virtual extern bool DeleteMessage([In] int MessageId);

        [DispId(1610809569)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public virtual extern bool ResetSession();

        [DispId(1610809570)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public virtual extern void ClosePOP3();

        /// <summary>
        /// Both decoders take and return plain strings passed as BSTRs.
        /// </summary>
        [DispId(1610809580)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string QuotedPrintableDecode([In][MarshalAs(UnmanagedType.BStr)] string s);

        [DispId(1610809581)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string Base64Decode([In][MarshalAs(UnmanagedType.BStr)] string s);
    }
}
