/*
 * Supplier identifier constants, with a separate live and test value for each of three clinical
 * system suppliers; callers pick one by name.
 */
namespace TalmeFen.Config
{
    public static class SupplierIds
    {
        public const string EMIS_WEB_LIVE = "<EMIS_WEB_LIVE_SUPPLIER_ID>";
        public const string EMIS_WEB_TEST = "<EMIS_WEB_TEST_SUPPLIER_ID>";
        public const string EMIS_PCS_LIVE = "<EMIS_PCS_LIVE_SUPPLIER_ID>";
        public const string EMIS_PCS_TEST = "<EMIS_PCS_TEST_SUPPLIER_ID>";
        public const string TPP_LIVE = "<TPP_LIVE_SUPPLIER_ID>";
        public const string TPP_TEST = "<TPP_TEST_SUPPLIER_ID>";
    }
}
