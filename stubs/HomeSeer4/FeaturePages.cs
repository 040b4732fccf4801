// Stand-in for the HS4 SDK's feature pages (HomeSeer.PluginSdk.Features): the members that part 012 calls.
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;

namespace HomeSeer.PluginSdk.Features
{
    /// <summary>
    /// A request that a feature page posts: a JSON object of strings whose "action" names the
    /// callback. Typed requests wrap it and share its values.
    /// </summary>
    public partial class JsonRequest
    {
        private const string ActionKey = "action";
        private readonly Dictionary<string, string> _values;

        public JsonRequest(JsonRequest request)
        {
            _values = request._values;
        }

        private JsonRequest(Dictionary<string, string> values)
        {
            _values = values ?? new Dictionary<string, string>();
        }

        public static JsonRequest FromJson(string json) => new JsonRequest(JsonConvert.DeserializeObject<Dictionary<string, string>>(json));

        public string Action => Get(ActionKey) ?? Request;

        public string Get(string key) => _values.TryGetValue(key, out string value) ? value : null;

        public void Put(string key, string value) => _values[key] = value;
    }

    /// <summary>
    /// A page under html/&lt;plug-in id&gt;/ whose posts are handed to the callback registered for
    /// the request's action.
    /// </summary>
    public abstract partial class AbstractFeaturePage
    {
        private readonly Dictionary<string, Func<JsonRequest, JsonResponse>> _callbacks = new Dictionary<string, Func<JsonRequest, JsonResponse>>();

        public abstract string FileName { get; set; }

        public abstract string Title { get; set; }

        protected void RegisterRequestCallback(string action, Func<JsonRequest, JsonResponse> callback) => _callbacks[action] = callback;

        public virtual string PostBackProc(string data, string user, int userRights)
        {
            JsonRequest request = JsonRequest.FromJson(data);
            if (!_callbacks.TryGetValue(request.Action ?? "", out var callback))
            {
                return JsonError.CreateJson($"No handler for request '{request.Action}' on page {FileName}");
            }
            return JsonConvert.SerializeObject(callback(request));
        }
    }
}

namespace HomeSeer.PluginSdk.Features.Responses
{
    /// <summary>The answer to a request, sent back to the page as JSON.</summary>
    public partial class JsonResponse
    {
        public string Action { get; }

        public JsonResponse(JsonRequest request)
        {
            Action = request.Action;
        }
    }

    public static partial class JsonError
    {
        public static string CreateJson(string message) => JsonConvert.SerializeObject(new { Error = message });
    }

    /// <summary>A response that the page applies as a list of actions, in order.</summary>
    public partial class PageActionResponse : JsonResponse
    {
        public List<FeaturePageAction> PageActions { get; set; } = new List<FeaturePageAction>();

        public PageActionResponse(JsonRequest request) : base(request)
        {
        }
    }
}

namespace HomeSeer.PluginSdk.Features.Responses.PageActions
{
    /// <summary>One change to the page: an action, the element it applies to and its value.</summary>
    public partial class FeaturePageAction
    {
        public string Action { get; }
        public string Selector { get; }
        public string Value { get; }

        public FeaturePageAction(string action, string selector, string value)
        {
            Action = action;
            Selector = selector;
            Value = value;
        }
    }
}
