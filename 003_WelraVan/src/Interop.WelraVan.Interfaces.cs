// The sources do not give the IIDs of these class interfaces: each Guid below is a new one, and
// each coclass interface carries the Guid of its class interface.
namespace WelraVan
{
    using System;
    using System.Runtime.InteropServices;

    [ComImport, Guid("C9B9B71A-6909-48C4-9470-C05ED5E66D61"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _xnNetwork
    {
        [DispId(0x60040000)][return: MarshalAs(UnmanagedType.BStr)]
        string xnWhoCreatedMe();
        [DispId(0x60040003)][return: MarshalAs(UnmanagedType.BStr)]
        string xnAddressToName([In, MarshalAs(UnmanagedType.BStr)] string strIP);
        [DispId(0x60040004)][return: MarshalAs(UnmanagedType.BStr)]
        string xnNameToAddress([In, MarshalAs(UnmanagedType.BStr)] string strName);
        [DispId(0x60040005)][return: MarshalAs(UnmanagedType.BStr)]
        string xnGetComputerName();
        [DispId(0x60040006)][return: MarshalAs(UnmanagedType.BStr)]
        string xnGetIpAddress();
        [DispId(0x60040007)][return: MarshalAs(UnmanagedType.BStr)]
        string xnGetUserName();
        [DispId(0x60040008)][return: MarshalAs(UnmanagedType.BStr)]
        string xnGetDomainName();
        [DispId(0x60040009)][return: MarshalAs(UnmanagedType.BStr)]
        string xnFormatIp([In, MarshalAs(UnmanagedType.BStr)] string sIp, [In] short iSections = 4);
        [DispId(0x6004000a)]
        double xnFromIpToNumber([In, MarshalAs(UnmanagedType.BStr)] string sIp);
        [DispId(0x6004000b)][return: MarshalAs(UnmanagedType.BStr)]
        string xnSimplifyIp([In, MarshalAs(UnmanagedType.BStr)] string sIp);
        [DispId(0x6004000c)]
        Array xnGetMACAddresses([In, Optional, DefaultParameterValue(""), MarshalAs(UnmanagedType.BStr)] string sDelimiter);
        [DispId(0x6004000d)]
        bool xnCheckMACAddress([MarshalAs(UnmanagedType.BStr), In] string sMACAddress, [In, MarshalAs(UnmanagedType.BStr), Optional, DefaultParameterValue("")] string sDelimiter);
        [DispId(0x6004000e)]
        bool xnSkipMACAddressValidation();
        [DispId(0x6004000f)][return: MarshalAs(UnmanagedType.BStr)]
        string xnDriveLetterToUNC([In, Out, MarshalAs(UnmanagedType.BStr)] ref string sDriveLetter);
        [DispId(0x60040010)][return: MarshalAs(UnmanagedType.BStr)]
        string xnResolvePathToUNC([In, MarshalAs(UnmanagedType.BStr)] string sPath);
    }

    [ComImport, Guid("C9B9B71A-6909-48C4-9470-C05ED5E66D61"), CoClass(typeof(xnNetworkClass))]
    public interface xnNetwork : _xnNetwork
    {
    }

    [ComImport, Guid("327963BF-F59F-4BCC-AA00-48D1EF6B7067"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _xnNumbers
    {
        [DispId(0x60040000)][return: MarshalAs(UnmanagedType.BStr)]
        string xnWhoCreatedMe();
        [DispId(0x60040001)][return: MarshalAs(UnmanagedType.BStr)]
        string xnChangeComma([In, MarshalAs(UnmanagedType.BStr)] string Value);
        [DispId(0x60040002)]
        bool xnCheckInputNumbers([In, Out] ref short iCodChar, [MarshalAs(UnmanagedType.IDispatch), In] object objControl, [In, Optional, DefaultParameterValue(true)] bool bBeepIfIncorrect, [DefaultParameterValue(false), Optional, In] bool bPlus, [Optional, In, DefaultParameterValue(false)] bool bMinus, [Optional, DefaultParameterValue(false), In] bool bDecimal);
        [DispId(0x60040003)][return: MarshalAs(UnmanagedType.BStr)]
        string xnFormatNumber([In, MarshalAs(UnmanagedType.Struct)] object Value, [Optional, DefaultParameterValue(false), In] bool bThousandSeparator, [DefaultParameterValue(false), Optional, In] bool bCurrency, [In] short iNumberOfDecimal = -1);
        [DispId(0x60040004)]
        short xnGetLowWord([In] int lDoubleWord);
        [DispId(0x60040005)]
        short xnGetHighWord([In, Out] ref int lDoubleWord);
        [DispId(0x60040006)]
        int xnMakeDoubleWord([In] short iHigh, [In] short iLow);
        [DispId(0x60040007)]
        short xnMakeWord([In] byte byHigh, [In] byte byLow);
        [DispId(0x60040008)][return: MarshalAs(UnmanagedType.BStr)]
        string xnGetInteger([In, MarshalAs(UnmanagedType.Struct)] object vNumber);
        [DispId(0x60040009)][return: MarshalAs(UnmanagedType.BStr)]
        string xnGetDecimal([In, MarshalAs(UnmanagedType.Struct)] object vNumber);
        [DispId(0x6004000a)]
        double xnTruncDecimal([In] double dNumber, [Out, In] ref short iDecimals);
        [DispId(0x6004000b)][return: MarshalAs(UnmanagedType.BStr)]
        string xnCleanNumber([In, MarshalAs(UnmanagedType.BStr)] string sText, [In, Optional, DefaultParameterValue(false)] bool bAcceptSpaces);
        [DispId(0x6004000c)]
        double xnCalcolaTotale([In] double dQta, [In] double dPrezzo, [In] double dSconto1, [In, Optional, DefaultParameterValue(0.0)] double dSconto2, [In, DefaultParameterValue(0.0), Optional] double dSconto3);
        [DispId(0x6004000d)]
        double xnCalcolaPrezzo([In] double dCosto, [Out, In] ref double dRicarico, [Optional, DefaultParameterValue(false), In] bool bIsMargine);
        [DispId(0x6004000e)]
        double xnCalcolaCosto([In] double dPrezzo, [In] double dRicarico);
        [DispId(0x6004000f)]
        double xnCalcolaRicarico([In] double dCosto, [In, Out] ref double dPrezzo);
        [DispId(0x60040010)]
        double xnCalcolaMargine([In] double dCosto, [In, Out] ref double dPrezzo);
        [DispId(0x60040011)]
        double xnCalcolaPrezzoDaScontare([In] double dCosto, [In] double dRicarico, [In] double dSconto1, [In] double dSconto2, [In] double dSconto3, [In, Optional, DefaultParameterValue(false)] bool bIsMargine);
        [DispId(0x60040012)]
        double xnRound([In] double dNumber, [In] int lNumDigitsAfterDecimal);
        [DispId(0x60040013)]
        double xnTrunc([In] double dNumber);
        [DispId(0x60040014)]
        int xnRoundUp([In] double dNumber);
    }

    [ComImport, Guid("327963BF-F59F-4BCC-AA00-48D1EF6B7067"), CoClass(typeof(xnNumbersClass))]
    public interface xnNumbers : _xnNumbers
    {
    }

    [ComImport, Guid("2B350AE6-2346-4C05-90F3-1D6E1F9D76E1"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _xnProcesses
    {
        [DispId(0x60040002)][return: MarshalAs(UnmanagedType.BStr)]
        string xnWhoCreatedMe();
    }

    [ComImport, Guid("2B350AE6-2346-4C05-90F3-1D6E1F9D76E1"), CoClass(typeof(xnProcessesClass))]
    public interface xnProcesses : _xnProcesses
    {
    }

    [ComImport, Guid("A90C8477-16AC-48EB-A7BF-3C2E3AB00705"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _xnRegistry
    {
        [DispId(0x60040000)][return: MarshalAs(UnmanagedType.BStr)]
        string xnWhoCreatedMe();
        [DispId(0x60040001)]
        bool xnSetRegistryValue([In] xn_eHkey hkey, [MarshalAs(UnmanagedType.BStr), In] string KeyName, [MarshalAs(UnmanagedType.BStr), In] string ValueName, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object Value);
        [DispId(0x60040002)][return: MarshalAs(UnmanagedType.Struct)]
        object xnGetRegistryValue([In] xn_eHkey hkey, [In, MarshalAs(UnmanagedType.BStr)] string KeyName, [MarshalAs(UnmanagedType.BStr), In] string ValueName, [MarshalAs(UnmanagedType.Struct), In, Out, Optional] ref object DefaultValue);
    }

    [ComImport, Guid("A90C8477-16AC-48EB-A7BF-3C2E3AB00705"), CoClass(typeof(xnRegistryClass))]
    public interface xnRegistry : _xnRegistry
    {
    }

    [ComImport, Guid("B6F95D47-098E-4FD5-8039-6A6D2147DA49"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _xnServices
    {
        [DispId(0x60040000)][return: MarshalAs(UnmanagedType.BStr)]
        string xnWhoCreatedMe();
        [DispId(0x60040001)]
        xn_eServiceStatus xnServiceStatus([In, MarshalAs(UnmanagedType.BStr)] string sServiceName, [In, Optional, DefaultParameterValue(""), MarshalAs(UnmanagedType.BStr)] string sComputerName);
        [DispId(0x60040002)]
        bool xnSendToService([In] xn_eServiceActions Action, [MarshalAs(UnmanagedType.BStr), In] string sServiceName, [MarshalAs(UnmanagedType.BStr), Optional, DefaultParameterValue(""), In] string sComputerName);
    }

    [ComImport, Guid("B6F95D47-098E-4FD5-8039-6A6D2147DA49"), CoClass(typeof(xnServicesClass))]
    public interface xnServices : _xnServices
    {
    }

    public enum xn_eHkey
    {
    }

    public enum xn_eServiceStatus
    {
    }

    public enum xn_eServiceActions
    {
    }
}
