using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Collections;
namespace WelraVan
{
	[ComImport, Guid("A0968621-54D7-414C-B407-4D20D818AA4C"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]public interface __xnTimer {
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(1)]void OnTimer();
	}
	[ComVisible(false)]public delegate void __xnTimer_OnTimerEventHandler();
	[TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]public sealed class __xnTimer_SinkHelper: __xnTimer {
		public __xnTimer_OnTimerEventHandler m_OnTimerDelegate;
		public int m_dwCookie;
		public void OnTimer()
		{
			if(m_OnTimerDelegate != null)
			{
				m_OnTimerDelegate();
			}
		}
		internal __xnTimer_SinkHelper()
		{
			m_dwCookie = 0;
			m_OnTimerDelegate = null;
		}
	}
	sealed partial class __xnTimer_EventProvider: __xnTimer_Event, IDisposable {
		private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
		private ArrayList m_aEventSinkHelpers;
		private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
		private void Init()
		{
			// Identifies the timer's outgoing event interface on the container; it must match
			// __xnTimer, which the sinks implement.
			Guid iid = typeof(__xnTimer).GUID;
			m_ConnectionPointContainer.FindConnectionPoint(ref iid, out m_ConnectionPoint);
			m_aEventSinkHelpers = new ArrayList();
		}
		public void add_OnTimer(__xnTimer_OnTimerEventHandler value)
		{
			// Adds and removes lock the provider, so the connection point, the sink list and the
			// cookies stay consistent.
			lock(this){
				if(m_ConnectionPoint == null)
				{
					Init();
				}
				{
					__xnTimer_SinkHelper __xnTimer_Sink;
					int cookie;
					__xnTimer_Sink = new __xnTimer_SinkHelper();
					// One Advise per added handler; the cookie is kept on the sink so that exactly
					// this sink can be unadvised later.
					m_ConnectionPoint.Advise(__xnTimer_Sink, out cookie);
					__xnTimer_Sink.m_dwCookie = cookie;
					__xnTimer_Sink.m_OnTimerDelegate = value;
					m_aEventSinkHelpers.Add(__xnTimer_Sink);
				}
			}// lock
		}
		public void remove_OnTimer(__xnTimer_OnTimerEventHandler value)
		{
			lock(this){
				if(m_aEventSinkHelpers != null)
				{
					int cnt;
					int index;
					// The count is taken before removal, so "1 < cnt" means other timer
					// subscriptions are still listed.
					cnt = m_aEventSinkHelpers.Count;
					index = 0;
					if(0 < cnt) {
						do{
							{
								__xnTimer_SinkHelper __xnTimer_Sink;
								__xnTimer_Sink = ((__xnTimer_SinkHelper)(m_aEventSinkHelpers[index]));
								if(__xnTimer_Sink.m_OnTimerDelegate != null)
								{
									if(__xnTimer_Sink.m_OnTimerDelegate.Equals(value))
									{
										m_aEventSinkHelpers.RemoveAt(index);
										m_ConnectionPoint.Unadvise(__xnTimer_Sink.m_dwCookie);
										if(1 < cnt)
										{
											break;
										}
										// The last subscription is gone, so the connection point
										// is released and cleared; a later add looks it up again.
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
		/// InvalidCastException. The connection point is looked up only on the first add.
		/// </summary>
		public __xnTimer_EventProvider(object connectionPointContainer)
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
