// Stand-in for the Z-Wave manufacturer and product catalogue library: manufacturer names by the
// manufacturer id of the Manufacturer Specific report (a few ids of the public list), and an
// empty certified-product catalogue (no product data is shipped here).
using System.Collections.Generic;

namespace ZWave_Company
{
    public static class ZW_Company
    {
        public enum MFG : ushort
        {
            Sigma_Designs = 0x0000,
            Leviton = 0x001D,
            Allegion = 0x003B,
            Jasco_Products = 0x0063,
            AEON_Labs = 0x0086,
            Kwikset = 0x0090,
            Fibargroup = 0x010F,
            Z_Wave_Me = 0x0115,
            Remotec = 0x5254
        }

        /// <summary>The manufacturer's name, or its id in hex when it is not in the list.</summary>
        public static string NameShort(int mfgId, object prodType, object prodId)
        {
            return System.Enum.IsDefined(typeof(MFG), (ushort)mfgId)
                ? ((MFG)mfgId).ToString().Replace('_', ' ')
                : "Unknown (0x" + mfgId.ToString("X4") + ")";
        }

        /// <summary>The manufacturer's name with the product type and id.</summary>
        public static string NameLong(int mfgId, int prodType, int prodId)
        {
            return NameShort(mfgId, null, null) + ", type 0x" + prodType.ToString("X4") + ", id 0x" + prodId.ToString("X4");
        }
    }

    public static class MFGExtensions
    {
        public static string ShortName(this ZW_Company.MFG mfg) => ZW_Company.NameShort((int)mfg, null, null);
    }
}

namespace ZWave_Company.ZWProductData
{
    public class ZWProductData
    {
        public string Cert_ID;
        public ushort MFG_ID;
        public ushort MFG_Prod_Type;
        public ushort MFG_Prod_ID;
        public string MFG_Trio;
        public string Product_SKU;
        public string Product_Name;
        public string Product_Frequency;
        public string Product_Category;
    }

    public class ZWProductDataFill
    {
        public List<ZWProductData> GetData() => new List<ZWProductData>();
    }
}
