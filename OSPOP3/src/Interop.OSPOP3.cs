/*
 * Declares the managed view of a COM POP3 mail component: a Session to connect, authenticate,
 * list, fetch and delete messages, plus its state and status enums and its event source. Calls
 * reach the component through the dual interfaces Session___v0 and _Session, which share DispIds,
 * so a member reached either way maps to one COM dispatch id. Events run the other way: the
 * component fires the IDispatch source interface __Session, whose five members each match one
 * delegate and one event in __Session_Event. Strings cross as BSTRs, and VBA.Collection carries
 * message lists and header values.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using VBA;

namespace OSPOP3
{
	/// <summary>
	/// Dual session interface holding both the properties and the methods; its methods carry the
	/// same DispIds as the matching _Session methods, and _VtblGap8 stands in for early vtable
	/// slots so the members after it keep their positions.
	/// </summary>
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[Guid("73367742-C3B0-406C-8F9C-700BBA743A6A")]
	public interface Session___v0
	{
		/// <summary>
		/// Readable and writable, unlike GetMessageList, which only returns a Collection; both
		/// cross as interface pointers.
		/// </summary>
		[DispId(1073938665)]
		Collection MessageList
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938665)]
			get;

			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938665)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;

		}



		/// <summary>
		/// Placeholder marked SpecialName that keeps vtable offsets for the members after it; it is
		/// not meant to be called.
		/// </summary>
		[SpecialName]
		void _VtblGap8();


		[DispId(1745027289)]
		string Login
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027289)]
			get;

			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027289)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;

		}



		/// <summary>
		/// Read-only here; GetMailboxSize is the method form returning the same int type.
		/// </summary>
		[DispId(1745027288)]
		int MailboxSize
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027288)]
			get;
		}



		[DispId(1745027287)]
		int MessageCount
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027287)]
			get;
		}



		/// <summary>
		/// Set-only, so a stored password cannot be read back through this interface.
		/// </summary>
		[DispId(1745027286)]
		string Password
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027286)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;

		}



		[DispId(1745027285)]
		int PortNumber
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027285)]
			get;

			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027285)]
			[param: In]
			set;

		}



		[DispId(1745027284)]
		bool RaiseError
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027284)]
			get;

			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027284)]
			[param: In]
			set;

		}



		/// <summary>
		/// Read-only, with no setter; it returns a Message interface pointer.
		/// </summary>
		[DispId(1745027283)]
		Message SelectedMessage
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027283)]
			get;

		}



		[DispId(1745027282)]
		string ServerName
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027282)]
			get;

			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027282)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;

		}



		/// <summary>
		/// Read-only; the value is one of the StateConstants members, 0 for popClosed through 8 for
		/// popError.
		/// </summary>
		[DispId(1745027281)]
		StateConstants State
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027281)]
			get;
		}



		[DispId(1745027280)]
		string Status
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027280)]
			get;

			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027280)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;

		}



		/// <summary>
		/// Takes a StatusOptionConstants flags value, so options combine with bitwise OR, e.g.
		/// soPOP3Requests | soErrors = 1 | 8 = 9.
		/// </summary>
		[DispId(1745027279)]
		StatusOptionConstants StatusOption
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027279)]
			get;

			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027279)]
			[param: In]
			set;

		}



		/// <summary>
		/// Read-only; it uses StatusTypeConstants, whose values are single bits, rather than the
		/// combinable StatusOption flags.
		/// </summary>
		[DispId(1745027278)]
		StatusTypeConstants StatusType
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027278)]
			get;
		}



		[DispId(1745027277)]
		int Timeout
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027277)]
			get;

			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027277)]
			[param: In]
			set;

		}



		/// <summary>
		/// All four parameters are Optional, so COM callers may omit any of them; the result is a
		/// bool.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809562)]
		bool OpenPOP3([Optional, In] [MarshalAs(UnmanagedType.BStr)] string ServerName, [Optional, In] int PortNumber, [Optional, In] [MarshalAs(UnmanagedType.BStr)] string Login, [Optional, In] [MarshalAs(UnmanagedType.BStr)] string Password);


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809563)]
		int GetMessageCount();


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809564)]
		int GetMailboxSize();


		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809565)]
		Collection GetMessageList();


		/// <summary>
		/// C# supplies RemoveFromServer = false at each call that leaves it out, so a plain
		/// GetMessage(id) passes false.
		/// </summary>
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809566)]
		Message GetMessage([In] int MessageId, [In] bool RemoveFromServer = false);


		/// <summary>
		/// NumberOfLines defaults to 0 in the same way when a caller omits it.
		/// </summary>
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809567)]
		Message GetMessageHeaders([In] int MessageId, [In] int NumberOfLines = 0);


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809568)]
		bool DeleteMessage([In] int MessageId);


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809569)]
		bool ResetSession();


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809570)]
		void ClosePOP3();


		/// <summary>
		/// Takes a BSTR and returns one; no message id or session argument is passed.
		/// </summary>
		[return: MarshalAs(UnmanagedType.BStr)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809580)]
		string QuotedPrintableDecode([In] [MarshalAs(UnmanagedType.BStr)] string s);


		[return: MarshalAs(UnmanagedType.BStr)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809581)]
		string Base64Decode([In] [MarshalAs(UnmanagedType.BStr)] string s);
	}
	/// <summary>
	/// Members count up from popClosed = 0 with no explicit values, so reordering them would change
	/// the numbers exchanged with the component.
	/// </summary>
	[Guid("23FD08DD-469B-4A27-8452-6686F7603B1D")]
	public enum StateConstants
	{
		popClosed,
		popResolvingHost,
		popHostResolved,
		popConnecting,
		popConnected,
		popAuthenticating,
		popAuthenticated,
		popClosing,
		popError
	}
	/// <summary>
	/// Bit flags: soNone is 0, the next four are single bits 1, 2, 4 and 8, and soAll = 15 is their
	/// union 1|2|4|8.
	/// </summary>
	[Guid("FCD6E5AA-C230-49B6-9B81-FFB2F7D97E7E")]
	public enum StatusOptionConstants
	{
		soNone,
		soPOP3Requests,
		soPOP3Responses,
		soStates = 4,
		soErrors = 8,
		soAll = 15
	}
	/// <summary>
	/// Each value is one bit and lines up with a StatusOptionConstants flag, e.g. stState = 4 =
	/// soStates and stError = 8 = soErrors.
	/// </summary>
	[Guid("53030AEE-BB31-443D-B67C-10C4782ADFA3")]
	public enum StatusTypeConstants
	{
		stPOP3Request = 1,
		stPOP3Response,
		stState = 4,
		stError = 8
	}
	/// <summary>
	/// Save returns a COM VARIANT, marshalled through UnmanagedType.Struct and seen in C# as
	/// object.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FHidden)]
	[Guid("EF9CAFF8-7DBC-40B8-ACA1-A7CF8ED8ED33")]
	[ComImport]
	public interface _Attachment
	{
		[return: MarshalAs(UnmanagedType.Struct)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809378)]
		object Save([In] [MarshalAs(UnmanagedType.BStr)] string FILE_Name);
	}
	/// <summary>
	/// Holds only a vtable gap; the readable Name and Values members are declared on Header.
	/// </summary>
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FHidden)]
	[Guid("76D9A33C-7B70-4495-9160-7244AFA2F94A")]
	public interface _Header
	{
		[SpecialName]
		void _VtblGap8();
	}
	/// <summary>
	/// Save is the only callable member; the gap placeholders before and after it keep its vtable
	/// slot in place.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FHidden)]
	[Guid("CB105679-B698-43BB-81C0-2C509B53534C")]
	[ComImport]
	public interface _Message
	{
		[SpecialName]
		void _VtblGap8();


		[SpecialName]
		void _VtblGap11();


		[SpecialName]
		void _VtblGap14();


		[return: MarshalAs(UnmanagedType.Struct)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809375)]
		object Save([In] [MarshalAs(UnmanagedType.BStr)] string FILE_Name);


		[SpecialName]
		void _VtblGap36();
	}
	/// <summary>
	/// Declares the same methods as Session___v0 with the same DispIds, but a single gap replaces
	/// the property slots.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FHidden)]
	[Guid("43251B46-6090-4FAC-8520-1895ACC421A3")]
	[ComImport]
	public interface _Session
	{
		[SpecialName]
		void _VtblGap8();


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809562)]
		bool OpenPOP3([Optional, In] [MarshalAs(UnmanagedType.BStr)] string ServerName, [Optional, In] int PortNumber, [Optional, In] [MarshalAs(UnmanagedType.BStr)] string Login, [Optional, In] [MarshalAs(UnmanagedType.BStr)] string Password);


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809563)]
		int GetMessageCount();


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809564)]
		int GetMailboxSize();


		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809565)]
		Collection GetMessageList();


		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809566)]
		Message GetMessage([In] int MessageId, [In] bool RemoveFromServer = false);


		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809567)]
		Message GetMessageHeaders([In] int MessageId, [In] int NumberOfLines = 0);


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809568)]
		bool DeleteMessage([In] int MessageId);


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809569)]
		bool ResetSession();


		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809570)]
		void ClosePOP3();


		[return: MarshalAs(UnmanagedType.BStr)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809580)]
		string QuotedPrintableDecode([In] [MarshalAs(UnmanagedType.BStr)] string s);


		[return: MarshalAs(UnmanagedType.BStr)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809581)]
		string Base64Decode([In] [MarshalAs(UnmanagedType.BStr)] string s);
	}
	/// <summary>
	/// IDispatch-only source interface the component fires events through; PreserveSig means a
	/// failing HRESULT is returned rather than raised as an exception.
	/// </summary>
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FHidden)]
	[Guid("64E7A82A-40CF-4BC0-9944-E5B9368623CB")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface __Session
	{
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(1)]
		void Connected();


		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(2)]
		void Closed();


		/// <summary>
		/// Description is in/out by ref, so a handler may replace the text and the new string is
		/// passed back to the component.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(3)]
		void ErrorPOP3([In] short Number, [In] [Out] [MarshalAs(UnmanagedType.BStr)] ref string Description);


		[DispId(4)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void StatusChanged([In] [MarshalAs(UnmanagedType.BStr)] string Status, [In] StatusTypeConstants StatusType);


		/// <summary>
		/// Also passed by ref in and out, so a handler can write a different StateConstants value
		/// back.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(5)]
		void StateChanged([In] [Out] ref StateConstants SESSION_STATE);
	}
	/// <summary>
	/// Each delegate copies the signature of one __Session member; ComVisible(false) keeps these
	/// types out of what COM sees.
	/// </summary>
	[ComVisible(false)]
	public delegate void __Session_ClosedEventHandler();
	[ComVisible(false)]
	public delegate void __Session_ConnectedEventHandler();
	[ComVisible(false)]
	public delegate void __Session_ErrorPOP3EventHandler([In] short Number, [In] [Out] [MarshalAs(UnmanagedType.BStr)] ref string Description);
	[ComVisible(false)]
	public delegate void __Session_StateChangedEventHandler([In] [Out] ref StateConstants SESSION_STATE);
	[ComVisible(false)]
	public delegate void __Session_StatusChangedEventHandler([In] [MarshalAs(UnmanagedType.BStr)] string Status, [In] StatusTypeConstants StatusType);
	/// <summary>
	/// Combines the callable members of Session___v0 with the events of __Session_Event, so one
	/// reference both drives the session and subscribes to it.
	/// </summary>
	public interface Session : Session___v0, __Session_Event
	{
	}
	public interface Message : Message___v0
	{
	}
	/// <summary>
	/// Adds read-only string members on top of _Attachment, whose only member is Save.
	/// </summary>
	public interface Attachment : _Attachment
	{
		string AttachmentName { get; }

		string ContentDisposition { get; }

		string ContentTransferEncoding { get; }

		string ContentType { get; }

		string Filename { get; }

		string Body { get; }
	}
	/// <summary>
	/// Name is a single string, while Values is a Collection rather than one string.
	/// </summary>
	public interface Header : _Header
	{
		string Name { get; }

		Collection Values { get; }
	}
	/// <summary>
	/// Plain interface with no COM attributes, exposing only a read-only name and address.
	/// </summary>
	public interface Email
	{
		string Name { get; }

		string Address { get; }
	}
	/// <summary>
	/// Read-only fields of one entry; ID and Size are ints, and UIDL is a string.
	/// </summary>
	public interface MessageListEntry
	{
		int ID { get; }

		int Size { get; }

		string UIDL { get; }
	}
	/// <summary>
	/// Subscribing with += attaches a handler whose signature matches the delegate of the
	/// same-named __Session member.
	/// </summary>
	public interface __Session_Event
	{
		event __Session_ConnectedEventHandler Connected;

		event __Session_ClosedEventHandler Closed;

		event __Session_ErrorPOP3EventHandler ErrorPOP3;

		event __Session_StatusChangedEventHandler StatusChanged;

		event __Session_StateChangedEventHandler StateChanged;
	}
}
