namespace GalbeTec
{
    // 014's RootAnalysisWindow imports this class's static members (using static GalbeTec.WPFDataGrid);
    // no caller uses any member of it, so it holds none.
    public static class WPFDataGrid
    {
    }
}
