/*
 * Deserializes a JSON list of capability definitions from an embedded resource into a dictionary
 * keyed by capability id. The classes mirror the JSON shape: a capability holds attributes, each
 * with a schema whose properties describe value and unit types, and commands, each with a list of
 * typed arguments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace STApi
{
    //get /capabilities가 리턴하는 capabilities를 표현하기 위한 클래스
    public class STCapability
    {
        public string id { get; set; }
        public int version { get; set; }
        public string name { get; set; }
        public string status { get; set; }

        public Dictionary<string, STAttribute> attributes { get; set; }
        public Dictionary<string, STCommand> commands { get; set; }
    }



    public class STAttribute
    {
        public STSchema schema { get; set; }
    }

    public class STSchema
    {
        public string title { get; set; }
        public string type { get; set; }
        public bool additionalProperties { get; set; }
        public STProperties properties { get; set; }
        public List<string> required { get; set; }
    }

    public class STProperties
    {
        public STType value { get; set; }
        public STType unit { get; set; }
    }

    public class STType
    {
        public string title { get; set; }
        public string type { get; set; }
        /// <summary>
        /// The attribute binds the JSON key "enum", which cannot be used as a plain C# identifier,
        /// to this property.
        /// </summary>
        [JsonProperty("enum")]
        public List<string> enum_ { get; set; }
        /// <summary>
        /// Nullable, so a schema without a bound leaves it null instead of 0.
        /// </summary>
        public double? minimum { get; set; }
        public double? maximum { get; set; }
        [JsonProperty("default")]
        public string default_ { get; set; }        
    }

    public class STCommand
    {
        public List<STArgument> arguments { get; set; }
    }

    public class STArgument
    {
        public string name { get; set; }
        public STType schema { get; set; }
        public bool required { get; set; }
    }

    public class STCapabilities
    {
        public Dictionary<string, STCapability> Capabilities { get; private set; }

        public STCapabilities()
        {
            LoadFromJson();
        }
        void LoadFromJson()
        {
            try
            {
                // ToDictionary throws on a null or repeated id, and a malformed resource throws
                // during deserialization; either failure lands in the catch below.
                Capabilities = JsonConvert.DeserializeObject<List<STCapability>>(Resource1.capabilities).ToDictionary(x => x.id, x => x);
            }
            catch(Exception ex)
            {
                // The error is only printed, so after any failure Capabilities stays null and
                // callers must check it.
                Console.WriteLine(ex);
            }            
        }
    }
}
