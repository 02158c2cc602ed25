/*
 * Drives the update searcher through IUpdateSearcher and expects a search result and the Online
 * value it was given.
 */
using WUApiLib;
using Xunit;

public class WUApiLibTests
{
    [Fact]
    public void TheSearcherIsCalledThroughItsInterface()
    {
        IUpdateSearcher searcher = new WindowsUpdateStandIn.UpdateSearcher();
        searcher.Online = false;

        Assert.NotNull(searcher.Search("IsInstalled=0"));
        Assert.False(searcher.Online);
    }
}
