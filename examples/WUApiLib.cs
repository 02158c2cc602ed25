/*
 * Runs one search with the given criteria through the IUpdateSearcher interface, using
 * WindowsUpdateStandIn's UpdateSearcher offline, and reports whether a result object came back.
 */
using System;
using WUApiLib;

/// <summary>
/// 007 CRITERIA: an offline search through the IUpdateSearcher interface.
/// </summary>
static class WUApiLibExample
{
    public static int Run(string[] args)
    {
        IUpdateSearcher searcher = new WindowsUpdateStandIn.UpdateSearcher();
        searcher.Online = false;
        ISearchResult result = searcher.Search(args[0]);
        // Online is read back from the searcher rather than assumed.
        Console.WriteLine("searched '" + args[0] + "' " + (searcher.Online ? "online" : "offline") + ": " + (result != null ? "a result" : "no result"));
        return 0;
    }
}
