using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Collections;
namespace WelraVan
{
	/// <summary>
	/// Event interface the dialog component raises through its connection point. The DispIds must
	/// match the component's type library, because calls are dispatched by id and not by name.
	/// </summary>
	[ComImport, Guid("0448D445-6297-458D-8E0B-6AD7EE4532B0"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]public interface __xnDialogs {
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(1)]void WMCommand([In] int hDlg, [In, Out] ref int wParam, [In, Out] ref int lParam);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(2)]void InitDialog([In] int hDlg);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(3)]void FileChange([In] int hDlg);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(4)]void FolderChange([In] int hDlg);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(5)]void DialogOK([In, Out] ref bool bCancel);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(6)]void TypeChange([In] int hDlg);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(7)]void DialogClose();
	}
	/// <summary>
	/// Help command values. Some names share a value: HELP_CONTENTS and HELP_INDEX are both 3, and
	/// HELP_SETCONTENTS and HELP_SETINDEX are both 5, so converting such a value back to a name may
	/// give either one.
	/// </summary>
	[Guid("1E703350-B6F1-4194-B36F-A87A769DA87B")]public enum EShowHelpCommands : int {
		HELP_COMMAND = (258),
		HELP_CONTENTS = (3),
		HELP_CONTEXT = (1),
		HELP_CONTEXTPOPUP = (8),
		HELP_FORCEFILE = (9),
		HELP_HELPONHELP = (4),
		HELP_INDEX = (3),
		HELP_KEY = (257),
		HELP_MULTIKEY = (513),
		HELP_PARTIALKEY = (261),
		HELP_QUIT = (2),
		HELP_SETCONTENTS = (5),
		HELP_SETINDEX = (5),
		HELP_SETWINPOS = (515),
		HELP_FINDER = (11),
	}
	
	/// <summary>
	/// Window-position values. SW_MAXIMIZE and SW_SHOWMAXIMIZED are both 3, so they are the same
	/// value under two names.
	/// </summary>
	[Guid("B4951A52-17E5-481D-A676-E48D52B66E80")]public enum EShowHelpWindowPos : int {
		SW_HIDE = (0),
		SW_MAXIMIZE = (3),
		SW_MINIMIZE = (6),
		SW_SHOW = (5),
		SW_SHOWMAXIMIZED = (3),
		SW_SHOWMINIMIZED = (2),
		SW_SHOWMINNOACTIVE = (7),
		SW_SHOWNA = (8),
		SW_SHOWNOACTIVATE = (4),
		SW_SHOWNORMAL = (1),
	}
	
	/// <summary>
	/// The delegates mirror the event interface signatures one to one, so the by-ref parameters
	/// keep their in/out meaning.
	/// </summary>
	[ComVisible(false)]public delegate void __xnDialogs_WMCommandEventHandler([In] int hDlg, [In, Out] ref int wParam, [In, Out] ref int lParam);
	[ComVisible(false)]public delegate void __xnDialogs_InitDialogEventHandler([In] int hDlg);
	[ComVisible(false)]public delegate void __xnDialogs_FileChangeEventHandler([In] int hDlg);
	[ComVisible(false)]public delegate void __xnDialogs_FolderChangeEventHandler([In] int hDlg);
	[ComVisible(false)]public delegate void __xnDialogs_DialogOKEventHandler([In, Out] ref bool bCancel);
	[ComVisible(false)]public delegate void __xnDialogs_TypeChangeEventHandler([In] int hDlg);
	[ComVisible(false)]public delegate void __xnDialogs_DialogCloseEventHandler();
	/// <summary>
	/// One sink is made per subscription, and only one of its delegate fields is set. Each
	/// interface method forwards to its own delegate, so events that sink was not subscribed for do
	/// nothing.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]public sealed class __xnDialogs_SinkHelper: __xnDialogs {
		public __xnDialogs_WMCommandEventHandler m_WMCommandDelegate;
		public __xnDialogs_InitDialogEventHandler m_InitDialogDelegate;
		public __xnDialogs_FileChangeEventHandler m_FileChangeDelegate;
		public __xnDialogs_FolderChangeEventHandler m_FolderChangeDelegate;
		public __xnDialogs_DialogOKEventHandler m_DialogOKDelegate;
		public __xnDialogs_TypeChangeEventHandler m_TypeChangeDelegate;
		public __xnDialogs_DialogCloseEventHandler m_DialogCloseDelegate;
		/// <summary>
		/// Cookie from IConnectionPoint.Advise, needed to Unadvise this sink; it stays 0 until
		/// Advise returns.
		/// </summary>
		public int m_dwCookie;
		/// <summary>
		/// wParam and lParam are passed by ref, so changes the handler makes go back to the caller.
		/// </summary>
		public void WMCommand(int hDlg,ref int wParam,ref int lParam)
		{
			if(m_WMCommandDelegate != null)
			{
				m_WMCommandDelegate(hDlg,ref wParam,ref lParam);
			}
		}
		public void InitDialog(int hDlg)
		{
			if(m_InitDialogDelegate != null)
			{
				m_InitDialogDelegate(hDlg);
			}
		}
		public void FileChange(int hDlg)
		{
			if(m_FileChangeDelegate != null)
			{
				m_FileChangeDelegate(hDlg);
			}
		}
		public void FolderChange(int hDlg)
		{
			if(m_FolderChangeDelegate != null)
			{
				m_FolderChangeDelegate(hDlg);
			}
		}
		/// <summary>
		/// bCancel is passed by ref; the value the handler leaves in it goes back to the caller.
		/// </summary>
		public void DialogOK(ref bool bCancel)
		{
			if(m_DialogOKDelegate != null)
			{
				m_DialogOKDelegate(ref bCancel);
			}
		}
		public void TypeChange(int hDlg)
		{
			if(m_TypeChangeDelegate != null)
			{
				m_TypeChangeDelegate(hDlg);
			}
		}
		public void DialogClose()
		{
			if(m_DialogCloseDelegate != null)
			{
				m_DialogCloseDelegate();
			}
		}
		internal __xnDialogs_SinkHelper()
		{
			m_dwCookie = 0;
			m_WMCommandDelegate = null;
			m_InitDialogDelegate = null;
			m_FileChangeDelegate = null;
			m_FolderChangeDelegate = null;
			m_DialogOKDelegate = null;
			m_TypeChangeDelegate = null;
			m_DialogCloseDelegate = null;
		}
	}
	sealed partial class __xnDialogs_EventProvider: __xnDialogs_Event, IDisposable {
		private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
		private ArrayList m_aEventSinkHelpers;
		private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
		/// <summary>
		/// Called lazily on the first subscription, and again after the last one is removed, since
		/// removal nulls both the connection point and the sink list.
		/// </summary>
		private void Init()
		{
			// Identifies the outgoing event interface to look up on the container; it must match
			// the interface the sinks implement, or FindConnectionPoint finds no connection point.
			Guid iid = typeof(__xnDialogs).GUID;
			m_ConnectionPointContainer.FindConnectionPoint(ref iid, out m_ConnectionPoint);
			m_aEventSinkHelpers = new ArrayList();
		}
		public void add_WMCommand(__xnDialogs_WMCommandEventHandler value)
		{
			// Every add and remove locks this provider, so the connection point, the sink list and
			// each cookie change together across threads.
			lock(this){
				if(m_ConnectionPoint == null)
				{
					Init();
				}
				{
					__xnDialogs_SinkHelper __xnDialogs_Sink;
					int cookie;
					__xnDialogs_Sink = new __xnDialogs_SinkHelper();
					// Each subscription gets its own sink and its own Advise, so a handler added
					// twice is advised twice and needs two removals.
					m_ConnectionPoint.Advise(__xnDialogs_Sink, out cookie);
					// The cookie from Advise is kept on the sink because Unadvise needs that exact
					// value to detach it.
					__xnDialogs_Sink.m_dwCookie = cookie;
					__xnDialogs_Sink.m_WMCommandDelegate = value;
					// The sink is listed only after Advise returns, so a failing Advise leaves no
					// sink behind.
					m_aEventSinkHelpers.Add(__xnDialogs_Sink);
				}
			}// lock
		}
		public void remove_WMCommand(__xnDialogs_WMCommandEventHandler value)
		{
			lock(this){
				// A null list means there are no subscriptions, either because none were added or
				// because the last one was removed; removing then does nothing.
				if(m_aEventSinkHelpers != null)
				{
					int cnt;
					int index;
					// The count is read before any removal, so the "1 < cnt" test below asks
					// whether other sinks were listed besides this one.
					cnt = m_aEventSinkHelpers.Count;
					index = 0;
					if(0 < cnt) {
						do{
							{
								__xnDialogs_SinkHelper __xnDialogs_Sink;
								__xnDialogs_Sink = ((__xnDialogs_SinkHelper)(m_aEventSinkHelpers[index]));
								if(__xnDialogs_Sink.m_WMCommandDelegate != null)
								{
									// Matching uses delegate equality, so any equal delegate
									// removes the first matching sink only; a handler that was
									// never added is ignored.
									if(__xnDialogs_Sink.m_WMCommandDelegate.Equals(value))
									{
										// The sink is taken off the list before Unadvise, and the
										// loop exits right after, so the shifted indices are never
										// read.
										m_aEventSinkHelpers.RemoveAt(index);
										m_ConnectionPoint.Unadvise(__xnDialogs_Sink.m_dwCookie);
										// When other sinks remain, the connection point stays in
										// use for them.
										if(1 < cnt)
										{
											break;
										}
										// This was the last sink, so the connection point is
										// released and both fields are cleared; the next add runs
										// Init again.
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
										break;
									}
								}
								// Sinks made for other events keep a null delegate for this one
								// and are skipped here.
								index++;
							}
						}while(index < cnt);
					}
				}
			}// lock
		}
		public void add_InitDialog(__xnDialogs_InitDialogEventHandler value)
		{
			lock(this){
				if(m_ConnectionPoint == null)
				{
					Init();
				}
				{
					__xnDialogs_SinkHelper __xnDialogs_Sink;
					int cookie;
					__xnDialogs_Sink = new __xnDialogs_SinkHelper();
					m_ConnectionPoint.Advise(__xnDialogs_Sink, out cookie);
					__xnDialogs_Sink.m_dwCookie = cookie;
					__xnDialogs_Sink.m_InitDialogDelegate = value;
					m_aEventSinkHelpers.Add(__xnDialogs_Sink);
				}
			}// lock
		}
		public void remove_InitDialog(__xnDialogs_InitDialogEventHandler value)
		{
			lock(this){
				if(m_aEventSinkHelpers != null)
				{
					int cnt;
					int index;
					cnt = m_aEventSinkHelpers.Count;
					index = 0;
					if(0 < cnt) {
						do{
							{
								__xnDialogs_SinkHelper __xnDialogs_Sink;
								__xnDialogs_Sink = ((__xnDialogs_SinkHelper)(m_aEventSinkHelpers[index]));
								if(__xnDialogs_Sink.m_InitDialogDelegate != null)
								{
									if(__xnDialogs_Sink.m_InitDialogDelegate.Equals(value))
									{
										m_aEventSinkHelpers.RemoveAt(index);
										m_ConnectionPoint.Unadvise(__xnDialogs_Sink.m_dwCookie);
										if(1 < cnt)
										{
											break;
										}
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
										break;
									}
								}
								index++;
							}
						}while(index < cnt);
					}
				}
			}// lock
		}
		public void add_FileChange(__xnDialogs_FileChangeEventHandler value)
		{
			lock(this){
				if(m_ConnectionPoint == null)
				{
					Init();
				}
				{
					__xnDialogs_SinkHelper __xnDialogs_Sink;
					int cookie;
					__xnDialogs_Sink = new __xnDialogs_SinkHelper();
					m_ConnectionPoint.Advise(__xnDialogs_Sink, out cookie);
					__xnDialogs_Sink.m_dwCookie = cookie;
					__xnDialogs_Sink.m_FileChangeDelegate = value;
					m_aEventSinkHelpers.Add(__xnDialogs_Sink);
				}
			}// lock
		}
		public void remove_FileChange(__xnDialogs_FileChangeEventHandler value)
		{
			lock(this){
				if(m_aEventSinkHelpers != null)
				{
					int cnt;
					int index;
					cnt = m_aEventSinkHelpers.Count;
					index = 0;
					if(0 < cnt) {
						do{
							{
								__xnDialogs_SinkHelper __xnDialogs_Sink;
								__xnDialogs_Sink = ((__xnDialogs_SinkHelper)(m_aEventSinkHelpers[index]));
								if(__xnDialogs_Sink.m_FileChangeDelegate != null)
								{
									if(__xnDialogs_Sink.m_FileChangeDelegate.Equals(value))
									{
										m_aEventSinkHelpers.RemoveAt(index);
										m_ConnectionPoint.Unadvise(__xnDialogs_Sink.m_dwCookie);
										if(1 < cnt)
										{
											break;
										}
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
										break;
									}
								}
								index++;
							}
						}while(index < cnt);
					}
				}
			}// lock
		}
		public void add_FolderChange(__xnDialogs_FolderChangeEventHandler value)
		{
			lock(this){
				if(m_ConnectionPoint == null)
				{
					Init();
				}
				{
					__xnDialogs_SinkHelper __xnDialogs_Sink;
					int cookie;
					__xnDialogs_Sink = new __xnDialogs_SinkHelper();
					m_ConnectionPoint.Advise(__xnDialogs_Sink, out cookie);
					__xnDialogs_Sink.m_dwCookie = cookie;
					__xnDialogs_Sink.m_FolderChangeDelegate = value;
					m_aEventSinkHelpers.Add(__xnDialogs_Sink);
				}
			}// lock
		}
		public void remove_FolderChange(__xnDialogs_FolderChangeEventHandler value)
		{
			lock(this){
				if(m_aEventSinkHelpers != null)
				{
					int cnt;
					int index;
					cnt = m_aEventSinkHelpers.Count;
					index = 0;
					if(0 < cnt) {
						do{
							{
								__xnDialogs_SinkHelper __xnDialogs_Sink;
								__xnDialogs_Sink = ((__xnDialogs_SinkHelper)(m_aEventSinkHelpers[index]));
								if(__xnDialogs_Sink.m_FolderChangeDelegate != null)
								{
									if(__xnDialogs_Sink.m_FolderChangeDelegate.Equals(value))
									{
										m_aEventSinkHelpers.RemoveAt(index);
										m_ConnectionPoint.Unadvise(__xnDialogs_Sink.m_dwCookie);
										if(1 < cnt)
										{
											break;
										}
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
										break;
									}
								}
								index++;
							}
						}while(index < cnt);
					}
				}
			}// lock
		}
		public void add_DialogOK(__xnDialogs_DialogOKEventHandler value)
		{
			lock(this){
				if(m_ConnectionPoint == null)
				{
					Init();
				}
				{
					__xnDialogs_SinkHelper __xnDialogs_Sink;
					int cookie;
					__xnDialogs_Sink = new __xnDialogs_SinkHelper();
					m_ConnectionPoint.Advise(__xnDialogs_Sink, out cookie);
					__xnDialogs_Sink.m_dwCookie = cookie;
					__xnDialogs_Sink.m_DialogOKDelegate = value;
					m_aEventSinkHelpers.Add(__xnDialogs_Sink);
				}
			}// lock
		}
		public void remove_DialogOK(__xnDialogs_DialogOKEventHandler value)
		{
			lock(this){
				if(m_aEventSinkHelpers != null)
				{
					int cnt;
					int index;
					cnt = m_aEventSinkHelpers.Count;
					index = 0;
					if(0 < cnt) {
						do{
							{
								__xnDialogs_SinkHelper __xnDialogs_Sink;
								__xnDialogs_Sink = ((__xnDialogs_SinkHelper)(m_aEventSinkHelpers[index]));
								if(__xnDialogs_Sink.m_DialogOKDelegate != null)
								{
									if(__xnDialogs_Sink.m_DialogOKDelegate.Equals(value))
									{
										m_aEventSinkHelpers.RemoveAt(index);
										m_ConnectionPoint.Unadvise(__xnDialogs_Sink.m_dwCookie);
										if(1 < cnt)
										{
											break;
										}
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
										break;
									}
								}
								index++;
							}
						}while(index < cnt);
					}
				}
			}// lock
		}
		public void add_TypeChange(__xnDialogs_TypeChangeEventHandler value)
		{
			lock(this){
				if(m_ConnectionPoint == null)
				{
					Init();
				}
				{
					__xnDialogs_SinkHelper __xnDialogs_Sink;
					int cookie;
					__xnDialogs_Sink = new __xnDialogs_SinkHelper();
					m_ConnectionPoint.Advise(__xnDialogs_Sink, out cookie);
					__xnDialogs_Sink.m_dwCookie = cookie;
					__xnDialogs_Sink.m_TypeChangeDelegate = value;
					m_aEventSinkHelpers.Add(__xnDialogs_Sink);
				}
			}// lock
		}
		public void remove_TypeChange(__xnDialogs_TypeChangeEventHandler value)
		{
			lock(this){
				if(m_aEventSinkHelpers != null)
				{
					int cnt;
					int index;
					cnt = m_aEventSinkHelpers.Count;
					index = 0;
					if(0 < cnt) {
						do{
							{
								__xnDialogs_SinkHelper __xnDialogs_Sink;
								__xnDialogs_Sink = ((__xnDialogs_SinkHelper)(m_aEventSinkHelpers[index]));
								if(__xnDialogs_Sink.m_TypeChangeDelegate != null)
								{
									if(__xnDialogs_Sink.m_TypeChangeDelegate.Equals(value))
									{
										m_aEventSinkHelpers.RemoveAt(index);
										m_ConnectionPoint.Unadvise(__xnDialogs_Sink.m_dwCookie);
										if(1 < cnt)
										{
											break;
										}
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
										break;
									}
								}
								index++;
							}
						}while(index < cnt);
					}
				}
			}// lock
		}
		public void add_DialogClose(__xnDialogs_DialogCloseEventHandler value)
		{
			lock(this){
				if(m_ConnectionPoint == null)
				{
					Init();
				}
				{
					__xnDialogs_SinkHelper __xnDialogs_Sink;
					int cookie;
					__xnDialogs_Sink = new __xnDialogs_SinkHelper();
					m_ConnectionPoint.Advise(__xnDialogs_Sink, out cookie);
					__xnDialogs_Sink.m_dwCookie = cookie;
					__xnDialogs_Sink.m_DialogCloseDelegate = value;
					m_aEventSinkHelpers.Add(__xnDialogs_Sink);
				}
			}// lock
		}
		public void remove_DialogClose(__xnDialogs_DialogCloseEventHandler value)
		{
			lock(this){
				if(m_aEventSinkHelpers != null)
				{
					int cnt;
					int index;
					cnt = m_aEventSinkHelpers.Count;
					index = 0;
					if(0 < cnt) {
						do{
							{
								__xnDialogs_SinkHelper __xnDialogs_Sink;
								__xnDialogs_Sink = ((__xnDialogs_SinkHelper)(m_aEventSinkHelpers[index]));
								if(__xnDialogs_Sink.m_DialogCloseDelegate != null)
								{
									if(__xnDialogs_Sink.m_DialogCloseDelegate.Equals(value))
									{
										m_aEventSinkHelpers.RemoveAt(index);
										m_ConnectionPoint.Unadvise(__xnDialogs_Sink.m_dwCookie);
										if(1 < cnt)
										{
											break;
										}
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
										break;
									}
								}
								index++;
							}
						}while(index < cnt);
					}
				}
			}// lock
		}
		/// <summary>
		/// The object must implement IConnectionPointContainer, or this cast throws
		/// InvalidCastException. No connection is made until the first handler is added.
		/// </summary>
		public __xnDialogs_EventProvider(object connectionPointContainer)
		{
			m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(connectionPointContainer));
		}
		public void Dispose()
		{
			Finalize();
			GC.SuppressFinalize(this);
		}
	}
}
