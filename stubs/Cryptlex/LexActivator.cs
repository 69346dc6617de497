// Stand-in for Cryptlex LexActivator and its licence server. It always refuses: no key is valid,
// no trial starts, no feature flag is set, deactivation and offline activation fail. No setting,
// date or test can turn it.
namespace Cryptlex
{
    public partial class LexActivatorException : System.Exception
    {
        public int Code { get; }
        public LexActivatorException(int code, string message) : base(message) { Code = code; }
    }

    public partial class ProductVersionFeatureFlag
    {
        public string Name { get; internal set; }
        public bool Enabled { get; internal set; }
        public string Data { get; internal set; }
    }

    public static partial class LexActivator
    {
        public enum PermissionFlags : uint { LA_USER = 1, LA_SYSTEM = 2, LA_IN_MEMORY = 4 }

        // Status codes as the callers read them.
        const int LA_FAIL = 1, LA_TRIAL_EXPIRED = 25, LA_E_OFFLINE_RESPONSE_FILE = 40,
            LA_E_PRODUCT_ID = 43, LA_E_LICENSE_KEY = 54;

        static string _productId;
        static bool _productData;

        public static void SetProductData(string productData)
        {
            if (string.IsNullOrEmpty(productData)) throw new LexActivatorException(LA_FAIL, "Invalid product data");
            _productData = true;
        }

        public static void SetProductId(string productId, PermissionFlags flags)
        {
            if (!_productData) throw new LexActivatorException(LA_FAIL, "Product data not set");
            if (string.IsNullOrEmpty(productId)) throw new LexActivatorException(LA_E_PRODUCT_ID, "Invalid product id");
            _productId = productId;
        }

        static void needProduct()
        {
            if (_productId == null) throw new LexActivatorException(LA_E_PRODUCT_ID, "Product id not set");
        }

        // Status-returning calls: without a product id that is the status, else the refusal.
        static int refuse(int code) => _productId == null ? LA_E_PRODUCT_ID : code;

        public static void SetLicenseKey(string key)
        {
            needProduct();
            if (string.IsNullOrWhiteSpace(key)) throw new LexActivatorException(LA_E_LICENSE_KEY, "Invalid license key");
        }

        // No key has ever been activated, so none is stored.
        public static string GetLicenseKey()
        {
            throw new LexActivatorException(LA_E_LICENSE_KEY, "No license key stored");
        }

        public static int ActivateLicense() => refuse(LA_E_LICENSE_KEY);
        public static int IsLicenseGenuine() => refuse(LA_FAIL);
        public static int DeactivateLicense() => refuse(LA_FAIL);
        public static int ActivateTrial() => refuse(LA_TRIAL_EXPIRED);
        public static int IsTrialGenuine() => refuse(LA_TRIAL_EXPIRED);
        public static int IsLocalTrialGenuine() => refuse(LA_TRIAL_EXPIRED);
        public static int ActivateLicenseOffline(string filePath) => refuse(LA_E_OFFLINE_RESPONSE_FILE);
        public static int GenerateOfflineActivationRequest(string filePath) => refuse(LA_FAIL);

        public static uint GetTrialExpiryDate()
        {
            throw new LexActivatorException(LA_TRIAL_EXPIRED, "No trial");
        }

        public static ProductVersionFeatureFlag GetProductVersionFeatureFlag(string name)
        {
            needProduct();
            throw new LexActivatorException(LA_FAIL, "Feature flag not found: " + name);
        }
    }
}
