namespace ObneLin {
    /// <summary>
    /// The requests the modeless form posts to the RequestHandler.
    /// </summary>
    public enum RequestId {
        None,
        GetDNlist,
        ResizeChannels
    }
}
