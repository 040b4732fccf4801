// Stand-in for the LifxNet library's product list: a few LIFX products (vendor 1) from LIFX's public product list, with what each can do.
using System.Linq;

namespace LifxNet.Products
{
    public class ProductFeatures
    {
        public bool? Color { get; internal set; }
        public bool? Infrared { get; internal set; }
    }

    public class Product
    {
        public uint Id { get; internal set; }
        public string Name { get; internal set; }
        public ProductFeatures Features { get; internal set; }
    }

    public static class ProductList
    {
        private static readonly Product[] LifxProducts =
        {
            New(10, "LIFX White 800 (Low Voltage)", false, false),
            New(22, "LIFX Color 1000", true, false),
            New(29, "LIFX+ A19", true, true)
        };

        private static Product New(uint id, string name, bool color, bool infrared) =>
            new Product { Id = id, Name = name, Features = new ProductFeatures { Color = color, Infrared = infrared } };

        /// <summary>The product, or null when it is unknown.</summary>
        public static Product GetProduct(uint vendor, uint product) =>
            vendor == 1 ? LifxProducts.FirstOrDefault(p => p.Id == product) : null;
    }
}
