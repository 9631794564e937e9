namespace ElveNix.Updater
{
    // What ReleaseCheck.Decide makes of a server's answer.
    public enum Decision
    {
        NothingOffered,
        Refuse,
        UpToDate,
        KeepNewer,
        Install,
    }
}
