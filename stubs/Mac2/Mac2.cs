// Stand-in for Mac2, the licence client whose server cannot be had here. Like a licence server that
// is out of reach, it always refuses: status is 3 (no active licence) for every product year and
// every call. No key, setting or argument changes that.
public static class Mac2
{
    /// <summary>The licence state for the product year (20 for 2020); always 3, refused.</summary>
    public static int status(int productYear, bool silent)
    {
        return 3;
    }
}
