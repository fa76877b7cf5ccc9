/*
 * Declares the .NET view of a COM time-survey component: dispatch interfaces whose methods are
 * called by DispId on the COM object, plus an event bridge for its ChangeRilRight notification. A
 * caller subscribes through __cptTimeSurveyQty_EventProvider. The provider wraps the object's
 * IConnectionPointContainer and finds the connection point for the __cptTimeSurveyQty event
 * interface on the first subscription. It then advises one __cptTimeSurveyQty_SinkHelper per added
 * handler. When the COM object fires ChangeRilRight, the connection point calls the sink, which
 * forwards to its stored delegate, and removing the last handler releases the connection point so
 * the next subscription starts over.
 */
namespace ConceptComTimeSurvey
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Threading;

    /// <summary>
    /// Handler signature for ChangeRilRight: no arguments and no result, matching the event
    /// interface method; ComVisible(false) keeps the delegate itself out of what COM sees.
    /// </summary>
    [ComVisible(false)]
    public delegate void __cptTimeSurveyQty_ChangeRilRightEventHandler();

    /// <summary>
    /// Sink object handed to IConnectionPoint.Advise; ClassInterfaceType.None means COM reaches it
    /// only through the __cptTimeSurveyQty dispatch interface it implements.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class __cptTimeSurveyQty_SinkHelper : __cptTimeSurveyQty
    {
        /// <summary>
        /// Cookie returned by Advise for this sink; remove_ChangeRilRight passes it to Unadvise to
        /// detach exactly this connection.
        /// </summary>
        public int m_dwCookie;
        /// <summary>
        /// Delegate invoked when the event fires; it is also the key remove_ChangeRilRight matches
        /// with Equals.
        /// </summary>
        public __cptTimeSurveyQty_ChangeRilRightEventHandler m_ChangeRilRightDelegate;

        internal __cptTimeSurveyQty_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_ChangeRilRightDelegate = null;
        }

        /// <summary>
        /// Called by the COM object through the connection point. The null check matters because
        /// add_ChangeRilRight advises the sink before storing the delegate, so an event arriving in
        /// that gap is dropped instead of throwing NullReferenceException.
        /// </summary>
        public void ChangeRilRight()
        {
            if (this.m_ChangeRilRightDelegate != null)
            {
                this.m_ChangeRilRightDelegate();
            }
        }
    }

    /// <summary>
    /// Outgoing interface the COM object calls on its sinks; Init looks up the connection point by
    /// this Guid, and DispId 1 identifies ChangeRilRight in the dispatch call.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), Guid("4346E4A0-4FCB-4D15-8CE0-378F533EE7FF"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface __cptTimeSurveyQty
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(1), PreserveSig]
        void ChangeRilRight();
    }

    internal sealed partial class __cptTimeSurveyQty_EventProvider : __cptTimeSurveyQty_Event, IDisposable
    {
        /// <summary>
        /// Sinks currently advised, one per successful add; null before the first add and again
        /// after the last matching remove.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null means not yet found or already released; add_ChangeRilRight uses that to decide
        /// whether Init must run.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;
        private IConnectionPointContainer m_ConnectionPointContainer;

        public void add_ChangeRilRight(__cptTimeSurveyQty_ChangeRilRightEventHandler handler)
        {
            // Subscription state only changes under a lock on this provider, so concurrent add and
            // remove calls cannot interleave between Init, Advise and the list update.
            Monitor.Enter(this);
            try
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __cptTimeSurveyQty_SinkHelper helper = new __cptTimeSurveyQty_SinkHelper();
                int cookie = 0;
                // If Advise throws, the helper never reaches the list, and the finally block still
                // releases the lock.
                this.m_ConnectionPoint.Advise(helper, out cookie);
                helper.m_dwCookie = cookie;
                helper.m_ChangeRilRightDelegate = handler;
                this.m_aEventSinkHelpers.Add(helper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }

        public __cptTimeSurveyQty_EventProvider(object RCWObject)
        {
            // Connection-point work is deferred to the first add; this cast queries the COM object
            // and throws InvalidCastException if it lacks IConnectionPointContainer.
            this.m_ConnectionPointContainer = (IConnectionPointContainer) RCWObject;
        }

        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs only when m_ConnectionPoint is null, so a point released by remove is found again
        /// on the next subscription; it also replaces the sink list with a fresh empty one.
        /// </summary>
        private void Init()
        {
            IConnectionPoint connectionPoint = null;
            // This must match the Guid on the __cptTimeSurveyQty event interface.
            Guid eventsId = new Guid("4346E4A0-4FCB-4D15-8CE0-378F533EE7FF");
            this.m_ConnectionPointContainer.FindConnectionPoint(ref eventsId, out connectionPoint);
            this.m_ConnectionPoint = connectionPoint;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Removes only the first sink whose delegate equals handler, so a handler added twice
        /// needs two removes. Nothing happens when the list is null or no delegate matches.
        /// </summary>
        public void remove_ChangeRilRight(__cptTimeSurveyQty_ChangeRilRightEventHandler handler)
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    // count is the list size at entry, taken before any removal. So count <= 1
                    // below means the matched sink was the only one. Example: one subscriber gives
                    // count 1; the match at index 0 empties the list and triggers the release.
                    int count = this.m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < count)
                    {
                        do
                        {
                            __cptTimeSurveyQty_SinkHelper item = (__cptTimeSurveyQty_SinkHelper) this.m_aEventSinkHelpers[index];
                            if ((item.m_ChangeRilRightDelegate != null) && item.m_ChangeRilRightDelegate.Equals(handler))
                            {
                                // Shifting the later entries is harmless here because the loop
                                // breaks right after handling this match.
                                this.m_aEventSinkHelpers.RemoveAt(index);
                                this.m_ConnectionPoint.Unadvise(item.m_dwCookie);
                                if (count <= 1)
                                {
                                    // With no sinks left, the point is released and both fields
                                    // cleared. That returns the provider to its starting state,
                                    // and a later add re-runs Init.
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            index++;
                        }
                        while (index < count);
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
    }

    /// <summary>
    /// DispIds are resolved per interface, so RestoreOriginal sharing 0x6002000a with WriteSurvey
    /// on _cptTimeSurvey causes no clash.
    /// </summary>
    [ComImport, Guid("71169D2A-902D-4C30-8996-26639315A508"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _cptTimeSurveyQty
    {
        [DispId(0x6002000a), MethodImpl(MethodImplOptions.InternalCall)]
        void RestoreOriginal();
    }

    /// <summary>
    /// Parameters marked Optional with DefaultParameterValue may be left out by C# callers; the
    /// listed value is then what gets passed.
    /// </summary>
    [ComImport, ComConversionLoss, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), Guid("DE241D45-4658-437F-989C-198F8A2B32C7")]
    public interface _cptTimeSurvey
    {
        /// <summary>
        /// Getter of an indexed property, read by lIndex and returned as a BSTR.
        /// </summary>
        [DispId(0x68020000), MethodImpl(MethodImplOptions.InternalCall), SpecialName][return: MarshalAs(UnmanagedType.BStr)]
        string get_TimeError([In] int lIndex);
        [DispId(0x60020005), MethodImpl(MethodImplOptions.InternalCall)]
        int NewSession([In, MarshalAs(UnmanagedType.BStr)] string sFirm, [In, MarshalAs(UnmanagedType.BStr)] string sUser);
        [DispId(0x60020006), MethodImpl(MethodImplOptions.InternalCall)]
        int NewSurvey([In] int lSessionId, [In, MarshalAs(UnmanagedType.BStr)] string sCause);
        [DispId(0x60020007), MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.BStr)]
        string GetParam([In] int lSurveyId, [In, MarshalAs(UnmanagedType.BStr)] string sCode);
        [DispId(0x60020008), MethodImpl(MethodImplOptions.InternalCall)]
        int SetParam([In] int lSurveyId, [In, MarshalAs(UnmanagedType.BStr)] string sCode, [In, MarshalAs(UnmanagedType.BStr)] string sValue, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string sUser, [In, Optional] bool bRefreshOnly);
        [DispId(0x60020009), MethodImpl(MethodImplOptions.InternalCall)]
        bool CheckSurvey([In] int lSurveyId, [In, Optional, DefaultParameterValue(0)] int lCheck);
        /// <summary>
        /// DateTimeConstant supplies the DateTime passed when dtForcedDateTime is omitted; every
        /// optional DateTime parameter in this interface carries the same constant.
        /// </summary>
        [DispId(0x6002000a), MethodImpl(MethodImplOptions.InternalCall)]
        int WriteSurvey([In] int lSurveyId, [In, Optional, DefaultParameterValue(0)] int lCheck, [In, Optional, DateTimeConstant(599264352000000000L)] DateTime dtForcedDateTime, [In, Optional, MarshalAs(UnmanagedType.BStr), DefaultParameterValue("")] string sForcedTerminalName);
        [DispId(0x6002000c), MethodImpl(MethodImplOptions.InternalCall)]
        int AutomateSurvey([In] int lSurveyId, [In, Optional, DefaultParameterValue(false)] bool bForce, [In, Out, Optional, DefaultParameterValue(false)] ref bool bUser);
        [DispId(0x6002000d), MethodImpl(MethodImplOptions.InternalCall)]
        int DeautomateSurvey([In] int lSurveyId);
        [DispId(0x6002000e), MethodImpl(MethodImplOptions.InternalCall)]
        bool FinalizeSurvey([In] int lSurveyId, [In, Out] ref int lRilTempId, [In, Optional, DefaultParameterValue(false)] bool bIstantBalance);
        /// <summary>
        /// Returns an error collection. The bool switches after lNestingID default to false, true,
        /// true, true, true, false in declaration order when omitted.
        /// </summary>
        [DispId(0x6002000f), MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs CheckSeq_Time([In] int lProdSheetId, [In] xn_eTimeSurveyProductionSheets iProdSheetType, [In, MarshalAs(UnmanagedType.BStr)] string sFirm, [In, Optional] int lNestingID, [In, Optional, DefaultParameterValue(false)] bool bUseBalanceServer, [In, Optional, DefaultParameterValue(true)] bool bUpdateLavorazioni, [In, Optional, DefaultParameterValue(true)] bool bUpdateComponent, [In, Optional, DefaultParameterValue(true)] bool bUpdatePrezzi, [In, Optional, DefaultParameterValue(true)] bool bUpdateCosti, [In, Optional, DefaultParameterValue(false)] bool bIgnoraLavEsterne, [In, Optional, MarshalAs(UnmanagedType.BStr), DefaultParameterValue("")] string sListinoVen);
        [DispId(0x60020010), MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs CheckSeq_Presence([In, MarshalAs(UnmanagedType.BStr)] string sFirm, [In, Optional, MarshalAs(UnmanagedType.BStr), DefaultParameterValue("")] string sEmployee, [In, Optional, DateTimeConstant(599264352000000000L)] DateTime dateStart, [In, Optional, DateTimeConstant(599264352000000000L)] DateTime dateEnd);
        /// <summary>
        /// objSurveyObject travels in both directions, so the COM side can hand back a different
        /// object in the caller's variable; omitting iRollBack passes eRollBackOnError.
        /// </summary>
        [DispId(0x60020011), MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs WriteAndCheck_Time([In, Out, MarshalAs(UnmanagedType.Interface)] ref cptTimeSurveyObj objSurveyObject, [In, Optional, DefaultParameterValue(xn_eWriteAndCheckRollBacks.eRollBackOnError)] xn_eWriteAndCheckRollBacks iRollBack);
        [DispId(0x60020013), MethodImpl(MethodImplOptions.InternalCall)]
        int WriteAndCheck_Operation([In, Out, MarshalAs(UnmanagedType.Interface)] ref cptTimeSurveyObj objSurveyObject, [In, Optional, DefaultParameterValue(xn_eWriteAndCheckRollBacks.eRollBackOnError)] xn_eWriteAndCheckRollBacks iRollBack);
        /// <summary>
        /// objRecords is marshalled as an IDispatch pointer both ways, and the caller's variable
        /// may be replaced on return.
        /// </summary>
        [DispId(0x60020014), MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs DeleteAndCheck_Time([In, Out, MarshalAs(UnmanagedType.IDispatch)] ref object objRecords, [In] int lSurveyId, [In, Optional] bool bUseBalanceServer, [In, Optional, DefaultParameterValue(xn_eWriteAndCheckRollBacks.eRollBackOnError)] xn_eWriteAndCheckRollBacks iRollBack);
        [DispId(0x60020017), MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyErrs WriteAndCheck_Presence([In, Out, MarshalAs(UnmanagedType.IDispatch)] ref object objRecords, [In, MarshalAs(UnmanagedType.BStr)] string sEmployee, [In, MarshalAs(UnmanagedType.BStr)] string sCause, [In] DateTime dateSurvey, [In, Optional, DefaultParameterValue(xn_eWriteAndCheckRollBacks.eRollBackOnError)] xn_eWriteAndCheckRollBacks iRollBack, [In, Optional] int lID, [In, Optional] int lSeconds, [In, Optional, MarshalAs(UnmanagedType.BStr)] string sJustification, [In, Optional, DateTimeConstant(599264352000000000L)] DateTime dateCheckStart, [In, Optional, DateTimeConstant(599264352000000000L)] DateTime dateCheckEnd);
        [DispId(0x60020018), MethodImpl(MethodImplOptions.InternalCall)]
        int DeleteAndCheck_Presence([In, Out, MarshalAs(UnmanagedType.IDispatch)] ref object objRecords, [In, MarshalAs(UnmanagedType.BStr)] string sWhere, [In, Optional, DefaultParameterValue(xn_eWriteAndCheckRollBacks.eRollBackOnError)] xn_eWriteAndCheckRollBacks iRollBack);
        [DispId(0x60020019), MethodImpl(MethodImplOptions.InternalCall)]
        void UpdateTimeSheet([In, MarshalAs(UnmanagedType.BStr)] string sFirm, [In, MarshalAs(UnmanagedType.BStr)] string sEmployee, [In, Optional, DateTimeConstant(599264352000000000L)] DateTime dtStart, [In, Optional, DateTimeConstant(599264352000000000L)] DateTime dtEnd, [In, Optional, DefaultParameterValue(false)] bool bRebuildAll);
        /// <summary>
        /// The verdict comes back as a string, while lNestingID and bNestingExist are in/out and
        /// can be filled in by the COM side.
        /// </summary>
        [DispId(0x6002001a), MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.BStr)]
        string IsProductionSheetSurveyable([In] int lProductionSheetId, [In] xn_eTimeSurveyProductionSheets iProductionSheetType, [In, MarshalAs(UnmanagedType.BStr)] string sFirm, [In, Optional, DefaultParameterValue(false)] bool bCheckQuantity, [In, Out, Optional] ref int lNestingID, [In, Out, Optional] ref bool bNestingExist, [In, Optional, DefaultParameterValue(xn_eTimeSurveyModes.eSurveyModeProduction)] xn_eTimeSurveyModes iProductionSheetMode);
        [DispId(0x6002001b), MethodImpl(MethodImplOptions.InternalCall)]
        bool ExportCamSheets([In, MarshalAs(UnmanagedType.BStr)] string sFirm, [In, Optional, MarshalAs(UnmanagedType.BStr), DefaultParameterValue("")] string sSheetCode);
        /// <summary>
        /// bAddSpaces is in/out with a default of true, so the caller's flag may be changed by the
        /// call.
        /// </summary>
        [DispId(0x60020029), MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.BStr)]
        string GetTable([In, MarshalAs(UnmanagedType.BStr)] string sTable, [In, MarshalAs(UnmanagedType.BStr)] string sFirm, [In, Out, Optional, DefaultParameterValue(true)] ref bool bAddSpaces);
    }

    [ComImport, Guid("8B952AFD-E5FF-4958-8D8D-F9B68B7947D1"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _cptTimeSurveyDets
    {
        /// <summary>
        /// The connection is passed by reference as an in/out interface pointer; lSurveyId may be
        /// omitted.
        /// </summary>
        [DispId(0x60020005), MethodImpl(MethodImplOptions.InternalCall)]
        bool Initialize([In, Out, MarshalAs(UnmanagedType.Interface)] ref ZenrorioComDatabase.xnConnection objConnection, [In, MarshalAs(UnmanagedType.BStr)] string sFirm, [In] int lProdSheet, [In] xn_eTimeSurveyProductionSheets iProdSheetType, [In, Optional] int lSurveyId);
        [DispId(0x60020006), MethodImpl(MethodImplOptions.InternalCall)]
        void RestoreOriginalQuantities([In, Optional, DefaultParameterValue(true)] bool bRestoreChildren);
    }

    /// <summary>
    /// GetEnumerator carries DispId -4, the standard new-enum id. Its custom marshaler turns the
    /// returned IEnumVARIANT into an IEnumerator, so foreach works on error collections.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), Guid("CBEBCBFA-1C91-4058-A104-761E4137C7BC")]
    public interface _cptTimeSurveyErrs : IEnumerable
    {
        [DispId(-4), MethodImpl(MethodImplOptions.InternalCall), TypeLibFunc(TypeLibFuncFlags.FHidden)][return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }

    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), Guid("D754FD19-79BF-4D06-9E01-703971D7686B"), ComImport]
    public interface _cptTimeSurveyDet
    {
        [DispId(0x6002000b), MethodImpl(MethodImplOptions.InternalCall)]
        void ResetSurveyID();
    }

    [ComImport, Guid("414F1BF9-25D2-4E0E-96EF-2B70B774F828"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _cptTimeSurveyObj
    {
        [DispId(0x68020002), SpecialName, MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.BStr)]
        string get_RuleKey([In] int lIndex);
        /// <summary>
        /// Details get and set share DispId 0x68020000, and the dispatch call kind tells them
        /// apart; the setter takes its value by reference.
        /// </summary>
        [DispId(0x68020000), SpecialName, MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.Interface)]
        cptTimeSurveyDets get_Details();
        [DispId(0x68020000), SpecialName, MethodImpl(MethodImplOptions.InternalCall)]
        void set_Details([In, Out, MarshalAs(UnmanagedType.Interface)] ref cptTimeSurveyDets p0);
        [DispId(0x6002000e), MethodImpl(MethodImplOptions.InternalCall)]
        void ResetSurveyID();
    }
}
