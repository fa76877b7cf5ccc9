/*
 * Declares runtime-callable wrappers for five COM classes. Each class is bound by its Guid to a
 * registered class, so creating one with new activates the COM server and returns a proxy. Every
 * method is extern with InternalCall and the Runtime code type, so there is no managed body: the
 * CLR forwards each call to the COM object. Strings are marshaled as BSTR, object parameters
 * marked Struct as VARIANT, and bool as VARIANT_BOOL. Arguments marked In and Out, or passed by
 * ref, are copied back into the caller's variables after the call returns.
 */
namespace WelraVan
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// With ClassInterfaceType.None no class interface is generated, so calls reach the COM object
    /// through the _xnNetwork and xnNetwork interfaces this class implements. Because the class
    /// implements those interfaces, a signature changed here without the matching interface change
    /// no longer compiles.
    /// </summary>
    [ComImport, Guid("47AAA38B-B348-4E22-8D9D-C5ADCB8859B1"), TypeLibType(TypeLibTypeFlags.FAppObject | TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FPreDeclId), ClassInterface(ClassInterfaceType.None)]
    public class xnNetworkClass : _xnNetwork, xnNetwork
    {
        /// <summary>
        /// The returned BSTR is copied into a managed string, and the marshaler then frees the
        /// native copy.
        /// </summary>
        [DispId(0x60040000), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnWhoCreatedMe();
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040003)]
        public virtual extern string xnAddressToName([In, MarshalAs(UnmanagedType.BStr)] string strIP);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040004)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnNameToAddress([In, MarshalAs(UnmanagedType.BStr)] string strName);
        [DispId(0x60040005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnGetComputerName();
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040006)]
        public virtual extern string xnGetIpAddress();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040007)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnGetUserName();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040008)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnGetDomainName();
        /// <summary>
        /// A C# caller who omits iSections passes 4. The short crosses as a 16-bit COM integer, so
        /// values outside its range cannot be passed.
        /// </summary>
        [DispId(0x60040009), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnFormatIp([In, MarshalAs(UnmanagedType.BStr)] string sIp, [In] short iSections = 4);
        /// <summary>
        /// The result arrives as a double rather than an integer type, so a caller who needs an
        /// integer must convert it.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6004000a)]
        public virtual extern double xnFromIpToNumber([In, MarshalAs(UnmanagedType.BStr)] string sIp);
        [DispId(0x6004000b), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnSimplifyIp([In, MarshalAs(UnmanagedType.BStr)] string sIp);
        /// <summary>
        /// The return is marshaled from a SAFEARRAY into a System.Array whose rank, bounds and
        /// element type come from the native array. Index it with GetLowerBound instead of assuming
        /// 0. Omitting sDelimiter passes "".
        /// </summary>
        [DispId(0x6004000c), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern Array xnGetMACAddresses([In, Optional, DefaultParameterValue(""), MarshalAs(UnmanagedType.BStr)] string sDelimiter);
        /// <summary>
        /// sMACAddress is required. sDelimiter is Optional with a default of "", so callers can
        /// leave it out.
        /// </summary>
        [DispId(0x6004000d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool xnCheckMACAddress([MarshalAs(UnmanagedType.BStr), In] string sMACAddress, [In, MarshalAs(UnmanagedType.BStr), Optional, DefaultParameterValue("")] string sDelimiter);
        [DispId(0x6004000e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool xnSkipMACAddressValidation();
        /// <summary>
        /// The drive letter is passed by reference in both directions, so the callee may replace
        /// the BSTR and the caller's variable is reassigned. The argument must therefore be a
        /// writable variable, not a literal.
        /// </summary>
        [DispId(0x6004000f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnDriveLetterToUNC([In, Out, MarshalAs(UnmanagedType.BStr)] ref string sDriveLetter);
        [DispId(0x60040010), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnResolvePathToUNC([In, MarshalAs(UnmanagedType.BStr)] string sPath);
    }

    /// <summary>
    /// Like the other wrappers here, this class exposes its methods only through the implemented
    /// _xnNumbers and xnNumbers interfaces. Values cross as COM doubles, shorts, ints, bytes, BSTRs
    /// and VARIANTs.
    /// </summary>
    [ComImport, ClassInterface(ClassInterfaceType.None), Guid("A64B9B82-A817-4E3A-97E2-A765A73C0D6F"), TypeLibType(TypeLibTypeFlags.FAppObject | TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FPreDeclId)]
    public class xnNumbersClass : _xnNumbers, xnNumbers
    {
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040000)]
        public virtual extern string xnWhoCreatedMe();
        [DispId(0x60040001), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnChangeComma([In, MarshalAs(UnmanagedType.BStr)] string Value);
        /// <summary>
        /// iCodChar is in/out, so the callee can overwrite the caller's character code. objControl
        /// is marshaled as IDispatch, so the object must be dispatchable. A managed object passed
        /// here is exposed through a COM-callable wrapper. Omitted flags default to true for
        /// bBeepIfIncorrect and false for bPlus, bMinus and bDecimal.
        /// </summary>
        [DispId(0x60040002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool xnCheckInputNumbers([In, Out] ref short iCodChar, [MarshalAs(UnmanagedType.IDispatch), In] object objControl, [In, Optional, DefaultParameterValue(true)] bool bBeepIfIncorrect, [DefaultParameterValue(false), Optional, In] bool bPlus, [Optional, In, DefaultParameterValue(false)] bool bMinus, [Optional, DefaultParameterValue(false), In] bool bDecimal);
        /// <summary>
        /// Value is marshaled as a VARIANT, so a boxed number or string of any supported type can
        /// be passed. Omitted arguments give false, false and -1 for the separator, currency and
        /// decimal-count parameters.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040003)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnFormatNumber([In, MarshalAs(UnmanagedType.Struct)] object Value, [Optional, DefaultParameterValue(false), In] bool bThousandSeparator, [DefaultParameterValue(false), Optional, In] bool bCurrency, [In] short iNumberOfDecimal = -1);
        /// <summary>
        /// lDoubleWord is passed by value here, while the high-word counterpart takes it by ref.
        /// Through that ref parameter the callee can write the caller's variable.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040004)]
        public virtual extern short xnGetLowWord([In] int lDoubleWord);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040005)]
        public virtual extern short xnGetHighWord([In, Out] ref int lDoubleWord);
        /// <summary>
        /// Both halves are signed 16-bit shorts. A caller holding an unsigned half above 32767 must
        /// cast it to short before the call.
        /// </summary>
        [DispId(0x60040006), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int xnMakeDoubleWord([In] short iHigh, [In] short iLow);
        /// <summary>
        /// The byte parameters map to COM unsigned 8-bit integers, so each one holds 0 to 255.
        /// </summary>
        [DispId(0x60040007), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short xnMakeWord([In] byte byHigh, [In] byte byLow);
        [DispId(0x60040008), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnGetInteger([In, MarshalAs(UnmanagedType.Struct)] object vNumber);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040009)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnGetDecimal([In, MarshalAs(UnmanagedType.Struct)] object vNumber);
        /// <summary>
        /// iDecimals is in/out, so after the call the caller's variable holds whatever value the
        /// callee left in it.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6004000a)]
        public virtual extern double xnTruncDecimal([In] double dNumber, [Out, In] ref short iDecimals);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6004000b)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnCleanNumber([In, MarshalAs(UnmanagedType.BStr)] string sText, [In, Optional, DefaultParameterValue(false)] bool bAcceptSpaces);
        /// <summary>
        /// dQta, dPrezzo and dSconto1 are required. dSconto2 and dSconto3 default to 0.0 when
        /// omitted.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6004000c)]
        public virtual extern double xnCalcolaTotale([In] double dQta, [In] double dPrezzo, [In] double dSconto1, [In, Optional, DefaultParameterValue(0.0)] double dSconto2, [In, DefaultParameterValue(0.0), Optional] double dSconto3);
        /// <summary>
        /// dRicarico is passed by reference in both directions, so it can change on return.
        /// bIsMargine defaults to false when omitted.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6004000d)]
        public virtual extern double xnCalcolaPrezzo([In] double dCosto, [Out, In] ref double dRicarico, [Optional, DefaultParameterValue(false), In] bool bIsMargine);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6004000e)]
        public virtual extern double xnCalcolaCosto([In] double dPrezzo, [In] double dRicarico);
        /// <summary>
        /// dPrezzo is passed by ref and can be rewritten by the callee, even though it is an input
        /// to the calculation.
        /// </summary>
        [DispId(0x6004000f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern double xnCalcolaRicarico([In] double dCosto, [In, Out] ref double dPrezzo);
        /// <summary>
        /// Same calling shape as the preceding method: dCosto by value, and dPrezzo by ref with its
        /// value copied back after the call.
        /// </summary>
        [DispId(0x60040010), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern double xnCalcolaMargine([In] double dCosto, [In, Out] ref double dPrezzo);
        /// <summary>
        /// All three discount arguments are required here, unlike the total calculation above. Only
        /// bIsMargine is optional, defaulting to false.
        /// </summary>
        [DispId(0x60040011), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern double xnCalcolaPrezzoDaScontare([In] double dCosto, [In] double dRicarico, [In] double dSconto1, [In] double dSconto2, [In] double dSconto3, [In, Optional, DefaultParameterValue(false)] bool bIsMargine);
        /// <summary>
        /// The digit count is a 32-bit int, while the other decimal counts in this class are
        /// shorts.
        /// </summary>
        [DispId(0x60040012), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern double xnRound([In] double dNumber, [In] int lNumDigitsAfterDecimal);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040013)]
        public virtual extern double xnTrunc([In] double dNumber);
        /// <summary>
        /// The result is a 32-bit int. A return value that does not fit cannot be represented in
        /// this signature.
        /// </summary>
        [DispId(0x60040014), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int xnRoundUp([In] double dNumber);
    }

    /// <summary>
    /// Unlike the other four classes, its type-library flags carry only FCanCreate, without
    /// FAppObject and FPreDeclId. Only xnWhoCreatedMe is declared on the class itself, and it uses
    /// a different DispId from the same-named members of the other classes.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FCanCreate), ClassInterface(ClassInterfaceType.None), Guid("559A5571-A389-4BC8-901C-711733AF5439")]
    public class xnProcessesClass : _xnProcesses, xnProcesses
    {
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x60040002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern string xnWhoCreatedMe();
    }

    /// <summary>
    /// Exposes two registry accessors through the _xnRegistry and xnRegistry interfaces. Both take
    /// the hive as the xn_eHkey enum, which is marshaled as its underlying integer.
    /// </summary>
    [ComImport, ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FAppObject | TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FPreDeclId), Guid("5258FEAF-7108-4F78-9745-2120D449DF08")]
    public class xnRegistryClass : _xnRegistry, xnRegistry
    {
        [DispId(0x60040000), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnWhoCreatedMe();
        /// <summary>
        /// Value is a VARIANT passed by reference in both directions, so the boxed object in the
        /// caller's variable may be replaced on return. The boolean result comes back as
        /// VARIANT_BOOL.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040001)]
        public virtual extern bool xnSetRegistryValue([In] xn_eHkey hkey, [MarshalAs(UnmanagedType.BStr), In] string KeyName, [MarshalAs(UnmanagedType.BStr), In] string ValueName, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object Value);
        /// <summary>
        /// The value read is returned as a VARIANT and unboxed into whatever CLR type matches its
        /// variant type, so callers must check or convert it. DefaultValue is by ref and marked
        /// Optional without a DefaultParameterValue.
        /// </summary>
        [DispId(0x60040002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object xnGetRegistryValue([In] xn_eHkey hkey, [In, MarshalAs(UnmanagedType.BStr)] string KeyName, [MarshalAs(UnmanagedType.BStr), In] string ValueName, [MarshalAs(UnmanagedType.Struct), In, Out, Optional] ref object DefaultValue);
    }

    /// <summary>
    /// Wraps service queries and commands, taking service names as BSTRs and actions and states as
    /// the xn_eServiceActions and xn_eServiceStatus enums.
    /// </summary>
    [ComImport, ClassInterface(ClassInterfaceType.None), Guid("801914DF-DBB9-438F-B1FD-629852E262A8"), TypeLibType(TypeLibTypeFlags.FAppObject | TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FPreDeclId)]
    public class xnServicesClass : _xnServices, xnServices
    {
        [DispId(0x60040000), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string xnWhoCreatedMe();
        /// <summary>
        /// The status comes back as the xn_eServiceStatus enum, converted from its underlying
        /// integer. Omitting sComputerName passes "".
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60040001)]
        public virtual extern xn_eServiceStatus xnServiceStatus([In, MarshalAs(UnmanagedType.BStr)] string sServiceName, [In, Optional, DefaultParameterValue(""), MarshalAs(UnmanagedType.BStr)] string sComputerName);
        /// <summary>
        /// Action is marshaled as the underlying integer of xn_eServiceActions. sComputerName is
        /// optional and defaults to "", as in xnServiceStatus.
        /// </summary>
        [DispId(0x60040002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool xnSendToService([In] xn_eServiceActions Action, [MarshalAs(UnmanagedType.BStr), In] string sServiceName, [MarshalAs(UnmanagedType.BStr), Optional, DefaultParameterValue(""), In] string sComputerName);
    }
}
