// Stand-in for Plugin.InAppBilling (v4-era API). The store answers unpaid: products are listed,
// nothing is owned unless a test marks it owned, a purchase never completes, and no purchase
// signature verifies. Nothing here decodes keys.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Plugin.InAppBilling
{
    public enum ItemType
    {
        InAppPurchase,
        Subscription
    }

    public enum PurchaseState
    {
        Purchased,
        Canceled,
        Refunded,
        Purchasing,
        Failed,
        Restored,
        Deferred,
        PaymentPending,
        Unknown
    }

    public class InAppBillingPurchase
    {
        public string Id { get; set; }
        public string ProductId { get; set; }
        public string PurchaseToken { get; set; }
        public PurchaseState State { get; set; }
        public DateTime TransactionDateUtc { get; set; }
    }

    public class InAppBillingProduct
    {
        public string ProductId { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string LocalizedPrice { get; set; }
        public string OriginalPrice { get; set; }
    }

    public class InAppBillingPurchaseException : Exception
    {
        public InAppBillingPurchaseException(string message) : base(message)
        {
        }
    }

    public interface IInAppBillingVerifyPurchase
    {
        Task<bool> VerifyPurchase(string signedData, string signature, string productId = null, string transactionId = null);
    }

    public interface IInAppBilling
    {
        Task<bool> ConnectAsync();
        Task DisconnectAsync();
        Task<InAppBillingPurchase> PurchaseAsync(string productId, ItemType itemType, string payload);
        Task<bool> AcknowledgePurchaseAsync(string purchaseToken);
        Task<IEnumerable<InAppBillingPurchase>> GetPurchasesAsync(ItemType itemType);
        Task<IEnumerable<InAppBillingProduct>> GetProductInfoAsync(ItemType itemType, params string[] productIds);
    }

    public static class CrossInAppBilling
    {
        static readonly List<InAppBillingPurchase> owned = new List<InAppBillingPurchase>();

        public static IInAppBilling Current { get; } = new InAppBillingImplementation();

        /// <summary>Stand-in only: when false the store cannot be reached (ConnectAsync answers false).</summary>
        public static bool StoreReachable { get; set; } = true;

        /// <summary>Stand-in only: a test marks a product as owned.</summary>
        public static void MarkOwnedForTest(string productId)
        {
            lock (owned)
            {
                owned.Add(new InAppBillingPurchase
                {
                    Id = Guid.NewGuid().ToString(),
                    ProductId = productId,
                    PurchaseToken = Guid.NewGuid().ToString(),
                    State = PurchaseState.Purchased,
                    TransactionDateUtc = DateTime.UtcNow
                });
            }
        }

        /// <summary>Stand-in only: a test gives back what it marked, so later tests start unpaid.</summary>
        public static void ClearOwnedForTest()
        {
            lock (owned)
            {
                owned.Clear();
            }
        }

        internal static List<InAppBillingPurchase> Owned()
        {
            lock (owned)
            {
                return owned.ToList();
            }
        }
    }

    public class InAppBillingImplementation : IInAppBilling
    {
        public Task<bool> ConnectAsync() => Task.FromResult(CrossInAppBilling.StoreReachable);

        public Task DisconnectAsync() => Task.CompletedTask;

        /// <summary>The purchase flow never completes here, so the answer is always null.</summary>
        public Task<InAppBillingPurchase> PurchaseAsync(string productId, ItemType itemType, string payload)
        {
            global::Android.App.Phone.AddLog("billing: purchase " + productId + " not completed");
            return Task.FromResult<InAppBillingPurchase>(null);
        }

        public Task<bool> AcknowledgePurchaseAsync(string purchaseToken)
        {
            return Task.FromResult(CrossInAppBilling.Owned().Any(p => p.PurchaseToken == purchaseToken));
        }

        /// <summary>Owned items; those marked by a test count as one-time purchases.</summary>
        public Task<IEnumerable<InAppBillingPurchase>> GetPurchasesAsync(ItemType itemType)
        {
            IEnumerable<InAppBillingPurchase> list = itemType == ItemType.InAppPurchase ? CrossInAppBilling.Owned() : new List<InAppBillingPurchase>();
            return Task.FromResult(list);
        }

        /// <summary>One product per requested id; ids containing "subs" are the subscriptions.</summary>
        public Task<IEnumerable<InAppBillingProduct>> GetProductInfoAsync(ItemType itemType, params string[] productIds)
        {
            var list = productIds
                .Where(id => id.Contains("subs") == (itemType == ItemType.Subscription))
                .Select(id => new InAppBillingProduct
                {
                    ProductId = id,
                    Name = id.Replace('_', ' '),
                    Description = "Item " + id,
                    LocalizedPrice = "$1.99",
                    OriginalPrice = "$1.99"
                })
                .ToList();
            return Task.FromResult<IEnumerable<InAppBillingProduct>>(list);
        }

        public static class InAppBillingSecurity
        {
            /// <summary>Stand-in: no key exists here, so the input is returned unchanged.</summary>
            public static string TransformString(string key, int i) => key;

            /// <summary>Stand-in: no purchase signature verifies.</summary>
            public static bool VerifyPurchase(string publicKey, string signedData, string signature) => false;
        }
    }
}
