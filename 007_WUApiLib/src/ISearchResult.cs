#pragma warning disable CS1591

namespace WUApiLib
{
    /// <summary>
    /// The result of IUpdateSearcher.Search; matched to the COM interface by its Guid.
    /// </summary>
    [System.Runtime.InteropServices.TypeIdentifier()]
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.Guid("D40CFF62-E08C-4498-941A-01E25F0FD33C")]
    public interface ISearchResult
    {
    }
}
