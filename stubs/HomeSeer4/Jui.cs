// Stand-in for the HS4 SDK's settings and config pages and their views (HomeSeer.Jui).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Types;
using Newtonsoft.Json;

namespace HomeSeer.Jui.Types
{
    public enum EToggleType { Switch, Checkbox }

    public enum EInputType { Text, Number, Decimal, Password }

    public enum ESelectListType { DropDown, DropDownList, RadioList }

    public enum ELabelType { Default, Preformatted }
}

namespace HomeSeer.Jui.Views
{
    /// <summary>One field of a page.</summary>
    public abstract partial class AbstractView
    {
        public string Id { get; set; }
        public string Name { get; set; }

        protected AbstractView(string id, string name) { Id = id; Name = name; }

        /// <summary>The value as the host shows and takes it.</summary>
        public abstract string GetStringValue();

        /// <summary>A copy of this view holding a value typed on the host.</summary>
        public abstract AbstractView WithStringValue(string value);
    }

    public partial class SelectListView : AbstractView
    {
        public List<string> Options { get; set; }
        public int Selection { get; set; } = -1;
        public ESelectListType Style { get; set; }

        public SelectListView(string id, string name, List<string> options, ESelectListType selectListType = ESelectListType.DropDown) : base(id, name)
        {
            Options = options; Style = selectListType;
        }

        public override string GetStringValue() => Selection >= 0 && Selection < Options.Count ? Options[Selection] : "";

        /// <summary>Takes an option's text or its index.</summary>
        public override AbstractView WithStringValue(string value)
        {
            int i = Options.IndexOf(value);
            if (i < 0 && !int.TryParse(value, out i)) i = -1;
            return new SelectListView(Id, Name, Options, Style) { Selection = i };
        }
    }

    public partial class ToggleView : AbstractView
    {
        public bool IsEnabled { get; set; }
        public EToggleType ToggleType { get; set; }

        public ToggleView(string id, string name, bool currentValue = false) : base(id, name) { IsEnabled = currentValue; }

        public override string GetStringValue() => IsEnabled ? "on" : "off";

        public override AbstractView WithStringValue(string value) =>
            new ToggleView(Id, Name, value == "on" || value == "true" || value == "1") { ToggleType = ToggleType };
    }

    public partial class InputView : AbstractView
    {
        public string Value { get; set; }
        public EInputType InputType { get; set; }

        [JsonConstructor]
        public InputView(string id, string name, string value = "", EInputType type = EInputType.Text) : base(id, name)
        {
            Value = value; InputType = type;
        }

        public InputView(string id, string name, EInputType type) : this(id, name, "", type) { }

        public override string GetStringValue() => InputType == EInputType.Password ? new string('*', (Value ?? "").Length) : Value;

        public override AbstractView WithStringValue(string value) => new InputView(Id, Name, value, InputType);
    }

    public partial class LabelView : AbstractView
    {
        public string Value { get; set; }
        public ELabelType LabelType { get; set; }

        public LabelView(string id, string name, string value = "") : base(id, name) { Value = value; }

        public override string GetStringValue() => Value;

        public override AbstractView WithStringValue(string value) => new LabelView(Id, Name, value) { LabelType = LabelType };
    }

    /// <summary>Views shown together under one title.</summary>
    public partial class ViewGroup : AbstractView
    {
        public List<AbstractView> Views { get; } = new List<AbstractView>();

        public ViewGroup(string id, string name) : base(id, name) { }

        public void AddView(AbstractView view) => Views.Add(view);

        public override string GetStringValue() => "";

        public override AbstractView WithStringValue(string value) => this;
    }

    /// <summary>A settings or device config page.</summary>
    public partial class Page
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public List<AbstractView> Views { get; } = new List<AbstractView>();

        private static readonly JsonSerializerSettings JsonSettings = new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto };

        /// <summary>Every view, those inside groups included.</summary>
        [JsonIgnore]
        public IEnumerable<AbstractView> AllViews =>
            Views.SelectMany(v => v is ViewGroup g ? new[] { v }.Concat(g.Views) : new[] { v });

        public void AddView(AbstractView view) => Views.Add(view);

        /// <summary>The page as HomeSeer passes it between host and plug-in.</summary>
        public string ToJsonString() => JsonConvert.SerializeObject(this, JsonSettings);

        public static Page FromJsonString(string json) => JsonConvert.DeserializeObject<Page>(json, JsonSettings);
    }

    public partial class PageFactory
    {
        public Page Page { get; private set; }

        public static PageFactory CreateSettingsPage(string id, string name) => new PageFactory { Page = new Page { Id = id, Name = name } };

        /// <summary>
        /// In this stub a device config page is built exactly like a settings page, with no page
        /// type recorded. The SDK marks the two kinds apart.
        /// </summary>
        public static PageFactory CreateDeviceConfigPage(string id, string name) => CreateSettingsPage(id, name);

        public PageFactory WithView(AbstractView view) { Page.AddView(view); return this; }
    }

    /// <summary>The plug-in's settings pages.</summary>
    public partial class SettingsCollection : IEnumerable<Page>
    {
        private readonly List<Page> _pages = new List<Page>();

        public void Add(Page page) => _pages.Add(page);

        public IEnumerator<Page> GetEnumerator() => _pages.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
