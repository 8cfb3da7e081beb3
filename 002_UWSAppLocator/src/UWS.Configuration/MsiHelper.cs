using System;
using System.Runtime.InteropServices;
using System.Text;

namespace UWS.Configuration
{
    /// <summary>
    /// Asks Windows Installer about installed products.
    /// </summary>
    public static class MsiHelper
    {
        /// <summary>
        /// The Windows Installer product code of UWS.
        /// </summary>
        private const string UwsProductCode = "{B1C5C3E4-36F4-4C4E-9F0B-5D2A8E7C1A60}";

        private const int ERROR_SUCCESS = 0;
        private const int ERROR_MORE_DATA = 234;

        [DllImport("msi.dll", CharSet = CharSet.Ansi, EntryPoint = "MsiGetProductInfoA")]
        private static extern int MsiGetProductInfo(string product, string property, StringBuilder valueBuf, ref int len);

        /// <summary>
        /// Gets the product code UWS is installed under.
        /// </summary>
        public static string GetUwsProductCode()
        {
            return UwsProductCode;
        }

        /// <summary>
        /// Gets the version of an installed product.
        /// </summary>
        /// <param name="productCode">The product code, such as "{B1C5C3E4-36F4-4C4E-9F0B-5D2A8E7C1A60}".</param>
        /// <returns>The version ("2.0.15.0"), or null when the product is not installed.</returns>
        public static string GetProductVersion(string productCode)
        {
            return GetProductInfo(productCode, "VersionString");
        }

        private static string GetProductInfo(string productCode, string property)
        {
            if (string.IsNullOrEmpty(productCode))
            {
                return null;
            }

            int len = 64;
            StringBuilder value = new StringBuilder(len);
            int ret = MsiGetProductInfo(productCode, property, value, ref len);
            if (ret == ERROR_MORE_DATA)
            {
                len++;
                value = new StringBuilder(len);
                ret = MsiGetProductInfo(productCode, property, value, ref len);
            }
            return ret == ERROR_SUCCESS ? value.ToString() : null;
        }
    }
}
