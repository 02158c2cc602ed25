/*
 * Declares a managed view of a COM update-searcher interface: Search passes a criteria string as a
 * BSTR and returns a result interface, and Online is a read/write flag.
 */
#pragma warning disable CS1591

namespace WUApiLib
{
    /// <summary>
    /// With ComImport and Guid, TypeIdentifier lets the runtime treat this embedded type as
    /// equivalent to other definitions carrying the same GUID.
    /// </summary>
    [System.Runtime.InteropServices.TypeIdentifier()]
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.Guid("8F45ABF1-F9AE-4B95-A933-F0F66E5056EA")]
    public interface IUpdateSearcher
    {

        /// <summary>
        /// InternalCall means there is no managed body; the runtime forwards the call to the COM
        /// object.
        /// </summary>
        [System.Runtime.InteropServices.DispId(1610743820)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
        WUApiLib.ISearchResult Search([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string criteria);

        /// <summary>
        /// Both accessors share one DispId, as a COM property's get and put do.
        /// </summary>
        [System.Runtime.InteropServices.DispId(1610743821)]
        bool Online { [System.Runtime.InteropServices.DispId(1610743821)] [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)] get; [System.Runtime.InteropServices.DispId(1610743821)] [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)] [param: System.Runtime.InteropServices.In()] set; }
    }
}
