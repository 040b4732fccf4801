/*
 * Carries one converted value for a code, numeric or string.
 */
namespace HSPI_Tuya
{
    internal class ValueUpdate
    {
        public string Code { get; set; }

        public double? Value { get; set; }

        public string StringValue { get; set; }
    }
}
