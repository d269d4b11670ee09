/*
 * Checks an in-app purchase's signature against a public key built from five constant parts,
 * serving as the verifier the billing plugin calls.
 */
using System.Threading.Tasks;
using Android.OS;
using Plugin.InAppBilling;
using static Plugin.InAppBilling.InAppBillingImplementation;

namespace LanleFen.Code
{
    public class Verify : IInAppBillingVerifyPurchase
    {
        const string key1 = "YOUR_PUBLIC_KEY_PART_1";
        const string key2 = "YOUR_PUBLIC_KEY_PART_2";
        const string key3 = "YOUR_PUBLIC_KEY_PART_3";
        const string key4 = "YOUR_PUBLIC_KEY_PART_4";
        const string key5 = "YOUR_PUBLIC_KEY_PART_5";

        public Task<bool> VerifyPurchase(string signedData, string signature, string productId = null, string transactionId = null)
        {
            // Each part goes through TransformString with its own index, 1 to 5, and the index
            // must match the one the stored part was prepared with.
            var k1 = InAppBillingSecurity.TransformString(key1, 1);
            var k2 = InAppBillingSecurity.TransformString(key2, 2);
            var k3 = InAppBillingSecurity.TransformString(key3, 3);
            var k4 = InAppBillingSecurity.TransformString(key4, 4);
            var k5 = InAppBillingSecurity.TransformString(key5, 5);
            // The parts are joined in order 1 to 5 into one key. productId and transactionId are
            // ignored, and the synchronous result is returned as a completed task.
            return Task.FromResult(InAppBillingSecurity.VerifyPurchase(k1 + k2 + k3 + k4 + k5, signedData, signature));
        }
    }
}
