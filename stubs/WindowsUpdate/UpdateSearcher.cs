// Stand-in for the Windows Update Agent, the host program that implements IUpdateSearcher. It
// searches nothing: every search gives an empty result. WUApiLib's interfaces are embedded interop
// types, so this file is compiled together with them into the program that calls it.
using WUApiLib;

namespace WindowsUpdateStandIn
{
    public class UpdateSearcher : IUpdateSearcher
    {
        public bool Online { get; set; }

        public ISearchResult Search(string criteria)
        {
            return new SearchResult();
        }

        private class SearchResult : ISearchResult
        {
        }
    }
}
