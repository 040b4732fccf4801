/*
 * Builds a lookup of category functions, keyed by category, from a JSON list in the functions
 * resource when constructed; any failure, including two entries with the same category, is printed
 * to the console and leaves Items null.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http.Headers;
using System.Net.Http;

namespace TuyaApi
{
    public class Categories
    {
        public Dictionary<string, DeviceCategoryFunctions> Items { get; private set; }

        public Categories()
        {
            LoadFromJson();
        }

        private void LoadFromJson()
        {
            try
            {
                Items = JsonConvert
                        .DeserializeObject<List<DeviceCategoryFunctions>>(Resource1.functions)
                        .ToDictionary(x => x.Category, x => x);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }
    }
}
