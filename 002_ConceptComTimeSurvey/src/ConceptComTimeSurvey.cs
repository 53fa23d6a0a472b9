/*
 * Gives .NET code typed access to a COM time-survey component, and routes the component's
 * ChangeRilRight event to .NET delegates. The underscore-prefixed interfaces are dual ComImport
 * declarations. A call reaches the component either through IDispatch, matched by each member's
 * DispId, or through the vtable, matched by declaration order. The event path runs from the
 * provider, which finds the component's connection point for __cptTimeSurveyQty, through one sink
 * helper per added handler, to that handler. Handlers are attached with add_ChangeRilRight and
 * detached with remove_ChangeRilRight, and removing the last one releases the connection point.
 */
namespace ConceptComTimeSurvey {
    using System;
    using System.Runtime.InteropServices;
    using System.Collections;
    using ExenetComDatabase;
    
    /// <summary>
    /// ComConversionLoss marks that some part of this interface's type-library description could
    /// not be represented exactly in managed form. Because the interface is dual and ComImport,
    /// keep members in their order: a vtable call goes to the slot given by declaration position,
    /// so inserting or reordering members sends calls to a different native method.
    /// </summary>
    [ComImport]
    [Guid("2438FD27-8BE6-4F1F-A082-56F1C271C519")]
    [ComConversionLoss]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _cptTimeSurvey {
        
        /// <summary>
        /// Declared as a plain method rather than a C# property because it takes an index, and C#
        /// cannot declare named indexed properties, so callers write get_TimeError(i).
        /// </summary>
        [DispId(1745027072)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_TimeError([In] int lIndex);
        
        /// <summary>
        /// Both strings are marshaled as BSTR; a null managed string crosses as a null BSTR.
        /// </summary>
        [DispId(1610809350)]
        int NewSession(
            [In, MarshalAs(UnmanagedType.BStr)] string sFirm, 
            [In, MarshalAs(UnmanagedType.BStr)] string sUser);
        
        [DispId(1610809351)]
        int NewSurvey(
            [In] int lSessionId, 
            [In, MarshalAs(UnmanagedType.BStr)] string sCause);
        
        [DispId(1610809352)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetParam(
            [In] int lSurveyId, 
            [In, MarshalAs(UnmanagedType.BStr)] string sCode);
        
        /// <summary>
        /// sUser is a ref BSTR, so whatever the component leaves in it is copied back into the
        /// caller's variable after the call. bRefreshOnly is Optional with no default value, so a
        /// C# caller that omits it passes false.
        /// </summary>
        [DispId(1610809353)]
        int SetParam(
            [In] int lSurveyId, 
            [In, MarshalAs(UnmanagedType.BStr)] string sCode, 
            [In, MarshalAs(UnmanagedType.BStr)] string sValue, 
            [In, Out, MarshalAs(UnmanagedType.BStr)] ref string sUser, 
            [In, Optional] bool bRefreshOnly);
        
        [DispId(1610809354)]
        bool CheckSurvey(
            [In] int lSurveyId, 
            [In] int lCheck = 0);
        
        /// <summary>
        /// DateTimeConstant supplies the DateTime a C# caller gets when omitting dtForcedDateTime,
        /// and an omitted sForcedTerminalName becomes an empty string.
        /// </summary>
        [DispId(1610809355)]
        int WriteSurvey(
            [In] int lSurveyId, 
            [In, Optional, DefaultParameterValue(0)] int lCheck, 
            [In, Optional, DateTimeConstant(599264352000000000)] DateTime dtForcedDateTime, 
            [In, MarshalAs(UnmanagedType.BStr)] string sForcedTerminalName = @"");
        
        /// <summary>
        /// bUser is a ref parameter yet optional; C# lets callers omit ref arguments only on COM
        /// interop interfaces like this one, passing a hidden temporary whose returned value is
        /// then lost.
        /// </summary>
        [DispId(1610809357)]
        int AutomateSurvey(
            [In] int lSurveyId, 
            [In, Optional, DefaultParameterValue(false)] bool bForce, 
            [In, Out, Optional, DefaultParameterValue(false)] ref bool bUser);
        
        [DispId(1610809358)]
        int DeautomateSurvey([In] int lSurveyId);
        
        /// <summary>
        /// lRilTempId is passed in and out, so the caller's variable holds the component's value
        /// after the call.
        /// </summary>
        [DispId(1610809359)]
        bool FinalizeSurvey(
            [In] int lSurveyId, 
            [In, Out] ref int lRilTempId, 
            [In] bool bIstantBalance = false);
        
        /// <summary>
        /// bTerminaForzatamente is in/out, so the component can change the caller's flag. The other
        /// optional flags default as their DefaultParameterValue attributes state; lNestingID, with
        /// none, defaults to 0.
        /// </summary>
        [DispId(1610809360)]
        [return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs CheckSeq_Time(
            [In] int lProdSheetId, 
            [In] xn_eTimeSurveyProductionSheets iProdSheetType, 
            [In, MarshalAs(UnmanagedType.BStr)] string sFirm, 
            [In, Optional] int lNestingID, 
            [In, Optional, DefaultParameterValue(false)] bool bUseBalanceServer, 
            [In, Optional, DefaultParameterValue(true)] bool bUpdateLavorazioni, 
            [In, Optional, DefaultParameterValue(true)] bool bUpdateComponent, 
            [In, Optional, DefaultParameterValue(true)] bool bUpdatePrezzi, 
            [In, Optional, DefaultParameterValue(true)] bool bUpdateCosti, 
            [In, Optional, DefaultParameterValue(false)] bool bIgnoraLavEsterne, 
            [In, Optional, DefaultParameterValue(@"")] [MarshalAs(UnmanagedType.BStr)] string sListinoVen, 
            [In, Out, Optional, DefaultParameterValue(false)] ref bool bTerminaForzatamente);
        
        [DispId(1610809361)]
        [return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs CheckSeq_Presence(
            [In, MarshalAs(UnmanagedType.BStr)] string sFirm, 
            [In, Optional, DefaultParameterValue(@"")] [MarshalAs(UnmanagedType.BStr)] string sEmployee, 
            [In, Optional, DateTimeConstant(599264352000000000)] DateTime dateStart, 
            [In, Optional, DateTimeConstant(599264352000000000)] DateTime dateEnd);
        
        /// <summary>
        /// objSurveyObject is a ref interface pointer, so the component may hand back a different
        /// object and the caller's variable then refers to it. Omitting iRollBack selects
        /// eRollBackOnError.
        /// </summary>
        [DispId(1610809362)]
        [return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs WriteAndCheck_Time(
            [In, Out, MarshalAs(UnmanagedType.Interface)] ref cptTimeSurveyObj objSurveyObject, 
            [In] xn_eWriteAndCheckRollBacks iRollBack = xn_eWriteAndCheckRollBacks.eRollBackOnError);
        
        [DispId(1610809364)]
        int WriteAndCheck_Operation(
            [In, Out, MarshalAs(UnmanagedType.Interface)] ref cptTimeSurveyObj objSurveyObject, 
            [In] xn_eWriteAndCheckRollBacks iRollBack = xn_eWriteAndCheckRollBacks.eRollBackOnError);
        
        /// <summary>
        /// objRecords is marshaled as an IDispatch pointer, so the object passed must expose
        /// IDispatch to COM.
        /// </summary>
        [DispId(1610809365)]
        [return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs DeleteAndCheck_Time(
            [In, Out, MarshalAs(UnmanagedType.IDispatch)] ref object objRecords, 
            [In] int lSurveyId, 
            [In, Optional] bool bUseBalanceServer, 
            [In] xn_eWriteAndCheckRollBacks iRollBack = xn_eWriteAndCheckRollBacks.eRollBackOnError);
        
        /// <summary>
        /// iRollBack takes its default through DefaultParameterValue rather than C# default syntax.
        /// Omitted lID and lSeconds become 0 and an omitted sJustification becomes null.
        /// </summary>
        [DispId(1610809368)]
        [return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs WriteAndCheck_Presence(
            [In, Out, MarshalAs(UnmanagedType.IDispatch)] ref object objRecords, 
            [In, MarshalAs(UnmanagedType.BStr)] string sEmployee, 
            [In, MarshalAs(UnmanagedType.BStr)] string sCause, 
            [In] DateTime dateSurvey, 
            [In, Optional, DefaultParameterValue(xn_eWriteAndCheckRollBacks.eRollBackOnError)] xn_eWriteAndCheckRollBacks iRollBack, 
            [In, Optional] int lID, 
            [In, Optional] int lSeconds, 
            [In, Optional, MarshalAs(UnmanagedType.BStr)] string sJustification, 
            [In, Optional, DateTimeConstant(599264352000000000)] DateTime dateCheckStart, 
            [In, Optional, DateTimeConstant(599264352000000000)] DateTime dateCheckEnd);
        
        [DispId(1610809369)]
        int DeleteAndCheck_Presence(
            [In, Out, MarshalAs(UnmanagedType.IDispatch)] ref object objRecords, 
            [In, MarshalAs(UnmanagedType.BStr)] string sWhere, 
            [In] xn_eWriteAndCheckRollBacks iRollBack = xn_eWriteAndCheckRollBacks.eRollBackOnError);
        
        [DispId(1610809370)]
        void UpdateTimeSheet(
            [In, MarshalAs(UnmanagedType.BStr)] string sFirm, 
            [In, MarshalAs(UnmanagedType.BStr)] string sEmployee, 
            [In, Optional, DateTimeConstant(599264352000000000)] DateTime dtStart, 
            [In, Optional, DateTimeConstant(599264352000000000)] DateTime dtEnd, 
            [In] bool bRebuildAll = false);
        
        [DispId(1610809371)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string IsProductionSheetSurveyable(
            [In] int lProductionSheetId, 
            [In] xn_eTimeSurveyProductionSheets iProductionSheetType, 
            [In, MarshalAs(UnmanagedType.BStr)] string sFirm, 
            [In, Optional, DefaultParameterValue(false)] bool bCheckQuantity, 
            [In, Out, Optional] ref int lNestingID, 
            [In, Out, Optional] ref bool bNestingExist, 
            [In] xn_eTimeSurveyModes iProductionSheetMode = xn_eTimeSurveyModes.eSurveyModeProduction);
        
        [DispId(1610809372)]
        bool ExportCamSheets(
            [In, MarshalAs(UnmanagedType.BStr)] string sFirm, 
            [In, MarshalAs(UnmanagedType.BStr)] string sSheetCode = @"");
        
        /// <summary>
        /// bAddSpaces is both ref and Out, so any value the component writes replaces the caller's
        /// flag.
        /// </summary>
        [DispId(1610809386)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetTable(
            [In, MarshalAs(UnmanagedType.BStr)] string sTable, 
            [In, MarshalAs(UnmanagedType.BStr)] string sFirm, 
            [In, Optional, DefaultParameterValue(true)] [Out] ref bool bAddSpaces);
    }
    
    [ComImport]
    [Guid("092787BB-5B6E-428C-9E8B-6490196DBD54")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _cptTimeSurveyDets {
        
        /// <summary>
        /// objConnection is passed by reference as an interface pointer, so the component may
        /// replace the caller's connection object.
        /// </summary>
        [DispId(1610809349)]
        bool Initialize(
            [In, Out, MarshalAs(UnmanagedType.Interface)] ref xnConnection objConnection, 
            [In, MarshalAs(UnmanagedType.BStr)] string sFirm, 
            [In] int lProdSheet, 
            [In] xn_eTimeSurveyProductionSheets iProdSheetType, 
            [In, Optional] int lSurveyId);
        
        [DispId(1610809350)]
        void RestoreOriginalQuantities([In] bool bRestoreChildren = true);
    }
    
    [ComImport]
    [Guid("96147BF4-1D09-44EE-B39B-0C58EF092316")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _cptTimeSurveyDet {
        
        [DispId(1610809355)]
        void ResetSurveyID();
    }
    
    /// <summary>
    /// Extending IEnumerable lets callers run foreach over the error collection directly.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    [Guid("3BAF063E-DBEB-41A0-BB57-BC5F81AF527A")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface _cptTimeSurveyErrs : System.Collections.IEnumerable {
        
        /// <summary>
        /// DispId -4 is the standard COM id for a collection enumerator. The custom marshaler wraps
        /// the component's IEnumVARIANT as a managed IEnumerator, and new hides the inherited
        /// IEnumerable.GetEnumerator with this marshaled version.
        /// </summary>
        [DispId(-4)]
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef=typeof(System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler))]
        new System.Collections.IEnumerator GetEnumerator();
    }
    
    [ComImport]
    [Guid("1008EE43-A425-4241-A2D7-F526C566C3E6")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _cptTimeSurveyObj {
        
        [DispId(1745027074)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_RuleKey([In] int lIndex);
        
        /// <summary>
        /// get_Details and set_Details share one DispId because they are the read and write halves
        /// of the same Details property.
        /// </summary>
        [DispId(1745027072)]
        [return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyDets get_Details();
        
        /// <summary>
        /// The setter takes the collection by reference, so the component may replace the caller's
        /// reference.
        /// </summary>
        [DispId(1745027072)]
        void set_Details([In, Out, MarshalAs(UnmanagedType.Interface)] ref cptTimeSurveyDets p0);
        
        [DispId(1610809359)]
        void ResetSurveyID();
    }
    
    [ComImport]
    [Guid("63E62C0F-2E27-4345-A5AA-4475AFC774CE")]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface _cptTimeSurveyQty {
        
        [DispId(1610809354)]
        void RestoreOriginal();
    }
    
    /// <summary>
    /// Outgoing event interface that the component calls through IDispatch only. Each event is
    /// matched by its DispId, so ChangeRilRight must keep DispId 1.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("B4B2CBEC-774A-47EC-90EC-07092BD3ED53")]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface __cptTimeSurveyQty {
        
        [PreserveSig]
        [DispId(1)]
        void ChangeRilRight();
    }
    
    /// <summary>
    /// ClassInterface None means COM sees only the __cptTimeSurveyQty interface on this sink. The
    /// provider creates one instance per added handler.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class __cptTimeSurveyQty_SinkHelper : __cptTimeSurveyQty {
        /// <summary>
        /// Assigned only after Advise succeeds, so an event arriving in between finds null and is
        /// skipped by the check in ChangeRilRight.
        /// </summary>
        public __cptTimeSurveyQty_ChangeRilRightEventHandler m_ChangeRilRightDelegate;
        /// <summary>
        /// Cookie returned by Advise; remove_ChangeRilRight passes it to Unadvise to detach exactly
        /// this sink.
        /// </summary>
        public int m_dwCookie;
        public void ChangeRilRight() {
            if (m_ChangeRilRightDelegate != null) {
                m_ChangeRilRightDelegate();
            }
        }
        internal __cptTimeSurveyQty_SinkHelper() {
            m_dwCookie = 0;
            m_ChangeRilRightDelegate = null;
        }
    }
    
    [ComVisible(false)]
    public delegate void __cptTimeSurveyQty_ChangeRilRightEventHandler();
    
    internal sealed partial class __cptTimeSurveyQty_EventProvider : __cptTimeSurveyQty_Event, IDisposable {
        /// <summary>
        /// Set by the constructor; Init queries it each time the connection point must be looked up
        /// again.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Created by Init and set to null again when the last sink is removed. Null means no
        /// handler is attached.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null before the first add and after the last remove; add_ChangeRilRight tests it to
        /// decide whether to run Init again.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        private void Init() {
            // Takes the event interface's IID from its Guid attribute so the lookup matches what
            // the component advertises.
            System.Guid iid = typeof(__cptTimeSurveyQty).GUID;
            // FindConnectionPoint asks the container for the connection point of the event
            // interface identified by iid.
            m_ConnectionPointContainer.FindConnectionPoint(ref iid, out m_ConnectionPoint);
            // Always a fresh empty list, because Init runs only when the connection point is null,
            // that is, when no sinks are attached.
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }

        public void add_ChangeRilRight(__cptTimeSurveyQty_ChangeRilRightEventHandler handler) {
            // Locking on the provider serializes add and remove, so the sink list and the
            // connection point change together.
            lock (this) {
                if (this.m_ConnectionPoint == null) {
                    Init();
                }
                __cptTimeSurveyQty_SinkHelper sinkHelper = new __cptTimeSurveyQty_SinkHelper();
                int cookie;
                // If Advise throws, the sink never reaches the list, so no handler is recorded for
                // a failed connection.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                sinkHelper.m_ChangeRilRightDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }

        public void remove_ChangeRilRight(__cptTimeSurveyQty_ChangeRilRightEventHandler handler) {
            lock (this) {
                if (this.m_aEventSinkHelpers != null) {
                    int count = m_aEventSinkHelpers.Count;
                    // count is read before the loop; this works because the loop breaks right
                    // after RemoveAt and never indexes the shortened list.
                    for (int index = 0; index < count; index++) {
                        __cptTimeSurveyQty_SinkHelper sinkHelper = ((__cptTimeSurveyQty_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Delegate Equals compares target and method. Only the first match is
                        // removed, so a handler added twice needs two removals, and a handler
                        // never added changes nothing.
                        if (sinkHelper.m_ChangeRilRightDelegate != null && sinkHelper.m_ChangeRilRightDelegate.Equals(handler)) {
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // count is the size before removal, so 1 means the list is now empty.
                            // For example, after adding A and B, removing A sees count 2 and keeps
                            // the connection point, and removing B then sees count 1 and releases
                            // it. The next add runs Init again.
                            if (count == 1) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// SuppressFinalize follows the Finalize call so the runtime does not finalize this object
        /// a second time.
        /// </summary>
        public void Dispose() {
            Finalize();
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The object must implement IConnectionPointContainer, or this cast throws
        /// InvalidCastException.
        /// </summary>
        public __cptTimeSurveyQty_EventProvider(object connectionPointContainer) {
            // Only the container is stored here; the connection point is looked up on the first
            // add_ChangeRilRight.
            m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(connectionPointContainer));
        }
    }
}
