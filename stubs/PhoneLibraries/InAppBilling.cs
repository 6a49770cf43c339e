// Stand-in for Plugin.InAppBilling: the store's billing service. It answers unpaid: no purchase is
// made or found. Only a test's own call to RecordPurchaseForTest makes it answer paid.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Plugin.InAppBilling
{
    public enum ItemType { InAppPurchase, Subscription }

    public enum PurchaseState { Unknown, Purchased, Canceled, Refunded, Purchasing, Failed, Restored, Deferred, FreeTrial, PaymentPending, PendingCompletion, PurchasedAndAcknowledged }

    public class InAppBillingPurchase
    {
        public string ProductId { get; set; }
        public string TransactionIdentifier { get; set; }
        public PurchaseState State { get; set; }
    }

    public class InAppBillingPurchaseException : Exception
    {
        public InAppBillingPurchaseException(string message) : base(message) { }
    }

    public class InAppBillingImplementation
    {
        readonly List<InAppBillingPurchase> purchases = new List<InAppBillingPurchase>();

        /// <summary>For tests only: the store then reports this product as bought.</summary>
        public void RecordPurchaseForTest(string productId) =>
            purchases.Add(new InAppBillingPurchase { ProductId = productId, TransactionIdentifier = Guid.NewGuid().ToString(), State = PurchaseState.Purchased });

        public Task<bool> ConnectAsync() => Task.FromResult(true);

        public Task DisconnectAsync() => Task.CompletedTask;

        /// <summary>The purchase flow is not completed here: the user is left unpaid.</summary>
        public Task<InAppBillingPurchase> PurchaseAsync(string productId, ItemType itemType, string obfuscatedAccountId = null, string obfuscatedProfileId = null) =>
            Task.FromResult(purchases.FirstOrDefault(p => p.ProductId == productId));

        public Task<bool> FinalizePurchaseAsync(string transactionIdentifier) => Task.FromResult(purchases.Any(p => p.TransactionIdentifier == transactionIdentifier));

        public Task<IEnumerable<InAppBillingPurchase>> GetPurchasesAsync(ItemType itemType) => Task.FromResult<IEnumerable<InAppBillingPurchase>>(purchases.ToList());
    }

    public static class CrossInAppBilling
    {
        public static bool IsSupported => true;

        public static InAppBillingImplementation Current { get; } = new InAppBillingImplementation();
    }
}
