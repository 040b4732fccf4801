/*
 * Gives named string properties over the key/value data of a request posted by the add-interface
 * page, each reading the key in its constant through Get.
 */
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWaveGui.Features
{
    public class AddInterfaceJsonRequest : JsonRequest
    {
        protected const string ModelTypeKey = "model-type";
        protected const string NameKey = "name";
        protected const string Config1Key = "config1";
        protected const string Config2Key = "config2";
        protected const string UniqueKey = "unique";

        /// <summary>
        /// ModelType, Name, Config1 and Config2 feed AddInterface, ModelType also picks the
        /// settings HTML, and Unique selects the interface to start.
        /// </summary>
        public string ModelType
        {
            get => Get(ModelTypeKey);
            private set => Put(ModelTypeKey, value);
        }

        public string Name
        {
            get => Get(NameKey);
            private set => Put(NameKey, value);
        }

        public string Config1
        {
            get => Get(Config1Key);
            private set => Put(Config1Key, value);
        }

        public string Config2
        {
            get => Get(Config2Key);
            private set => Put(Config2Key, value);
        }

        public string Unique
        {
            get => Get(UniqueKey);
            private set => Put(UniqueKey, value);
        }

        /// <summary>
        /// Wraps an existing request by handing it to the base constructor.
        /// </summary>
        public AddInterfaceJsonRequest(JsonRequest request) : base(request)
        {
        }
    }
}
