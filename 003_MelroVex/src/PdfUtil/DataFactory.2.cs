namespace MelroVex.PdfUtil
{
    /// <summary>
    /// Keeps connection settings so callers can create data managers without seeing the
    /// credentials.
    /// </summary>
    public class DataFactory : IDataFactory
    {
        private string ServerName;
        private string DatabaseName;
        private string UserName;
        private string Password;

        /// <summary>
        /// An empty user name and password are passed on unchanged when none are given.
        /// </summary>
        public DataFactory(string ServerName, string DatabaseName, string UserName = "", string Password = "")
        {
            this.ServerName = ServerName;
            this.DatabaseName = DatabaseName;
            this.UserName = UserName;
            this.Password = Password;
        }

        /// <summary>
        /// Each call returns a new DataManager built from the same settings.
        /// </summary>
        public IDataManager CreateDataManager()
        {
            return new DataManager(ServerName, DatabaseName, UserName, Password);
        }
    }
}
