namespace HSPI_ZWaveGui.Features
{
    using System.Collections.Generic;

    using global::HomeSeer.PluginSdk.Features;

    /// <summary>
    /// Request wrapper that requires a file name and fails at construction when it is missing.
    /// </summary>
    public class StartBackupRestoreRequest: JsonRequest
    {
        /// <summary> The file name key </summary>
        protected const string FileNameKey = "file-name";

        /// <summary> Gets the file name. </summary>
        /// <value> Gets the file name. </value>
        public string FileName
        {
            get => this.Get(FileNameKey);

            private set => this.Put(FileNameKey, value);
        }

        /// <summary> Initializes a new instance of the StartBackupRestoreRequest class. </summary>
        /// <param name="request"> The request. </param>
        public StartBackupRestoreRequest(JsonRequest request)
            : base(request)
        {
            if (!request.Contains(FileNameKey))
            {
                throw new KeyNotFoundException("file-name key not found in data");
            }
        }
    }
}
