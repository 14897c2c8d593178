namespace SyroRen
{
    class config
    {
        /// <summary>
        /// SQLite connection string built on each read, so a later change of DatabaseFile takes
        /// effect.
        /// </summary>
        public static string DataSource => $"data source={DatabaseFile}";
        /// <summary>
        /// Empty until set; the connection string then holds no file name.
        /// </summary>
        public static string DatabaseFile = "";
    }
}
