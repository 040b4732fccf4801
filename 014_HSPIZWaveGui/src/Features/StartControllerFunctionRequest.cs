namespace HSPI_ZWaveGui.Features
{
    using System.Collections.Generic;

    using global::HomeSeer.PluginSdk.Features;

    using global::HSPI_ZWaveGui.Model.ZWave;
    using global::HSPI_ZWaveGui.Util;

    /// <summary>
    /// Request wrapper for a controller function given by its key string; the key must be present
    /// or construction throws.
    /// </summary>
    public class StartControllerFunctionRequest: JsonRequest
    {
        /// <summary> The controller function key </summary>
        protected const string ControllerFunctionKey = "controller-func";

        /// <summary> Gets the controller function name. </summary>
        /// <value> Gets the controller function name. </value>
        public string ControllerFunction
        {
            get => this.Get(ControllerFunctionKey);

            private set => this.Put(ControllerFunctionKey, value);
        }

        /// <summary> Initializes a new instance of the StartControllerFunctionRequest class. </summary>
        /// <param name="request"> The request. </param>
        public StartControllerFunctionRequest(JsonRequest request)
            : base(request)
        {
            if (!request.Contains(ControllerFunctionKey))
            {
                throw new KeyNotFoundException("controller-func key not found in data");
            }
        }

        /// <summary> Gets controller function. </summary>
        /// <returns> The controller function. </returns>
        public EControllerFunction GetControllerFunction()
        {
            // Maps the raw key to the enum. What an unknown key produces depends on
            // GetFunctionByKey.
            return ControllerFunctionExt.GetFunctionByKey(this.Get(ControllerFunctionKey));
        }
    }
}
