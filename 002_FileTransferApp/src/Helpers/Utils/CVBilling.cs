/*
 * Tracks whether in-app products are unlocked and caches each product's status in secure storage
 * under a fixed prefix plus the product ID. IsUnlocked reads that cache, and when no entry exists
 * it falls through to CheckPurchase, which asks the store for past purchases and writes "true" if
 * one is found. MakePurchase runs a store purchase and writes the same key once the purchase is
 * finalized. UpdateState copies the unlimited product's status into the static flags. Test mode
 * skips the store entirely.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Plugin.InAppBilling;
using Xamarin.Essentials;

namespace FileTransferApp.Helpers.Utils
{
    public static class CVBilling
    {
        public static bool IsFullyUnlocked { get; set; }
        public static bool? unlockunlimitedAll { get; set; }


        /// <summary>
        /// Goes through IsUnlocked, so it may contact the store when nothing is cached.
        /// SettingsProvider calls it after writing the unlock key itself.
        /// </summary>
        public async static Task UpdateState()
        {
            var unl = await IsUnlocked(Constants.ProductID.unlockunlimited.ToString());
            unlockunlimitedAll = unl;
            Utilities.Log($"Checking Unlock Status {unl}");

            IsFullyUnlocked = unl;
        }


        static async public Task<bool> IsUnlocked(string prodID)
        {

            if (Constants.TestMode)
            {
                return true;
            }

            var val = await SecureStorage.GetAsync("SSFTW" + prodID);
            if (val == null)
            {
                return await CheckPurchase(prodID);
            }

            // Only the exact text "true" counts. Any other stored value is treated as locked, and
            // the store is not checked again.
            return val == "true";
        }


        /// <summary>
        /// Returns true only when the store reports Purchased. Other states, a null result, no
        /// connection, unsupported billing or an exception all end in false.
        /// </summary>
        static async public Task<bool> MakePurchase(string prodID)
        {
            if (Constants.TestMode)
            {
                await SecureStorage.SetAsync("SSFTW" + prodID, "true");

                return true;
            }

            // check the "CrossInAppBilling.isSupported" property to avoid unnecessary calls
            if (!CrossInAppBilling.IsSupported)
                return false;

            var billing = CrossInAppBilling.Current;
            try
            {
                // connect to the billing service
                var connected = await billing.ConnectAsync();
                if (!connected)
                {
                    // we are offline or can't connect, don't try to purchase
                    return false;
                }


                // check purchases
                var p = await billing.PurchaseAsync(prodID, Plugin.InAppBilling.ItemType.InAppPurchase, null, null);

                if (p == null)
                {
                    return false;
                }

                if (p.State == PurchaseState.Purchased)
                {
                    //WE HAVE MADE PURCHASE!!!!!
                    await CrossInAppBilling.Current.FinalizePurchaseAsync(p.TransactionIdentifier);
                    // The purchase is finalized before the flag is written, so if finalizing
                    // throws, the catch blocks run and nothing is cached.
                    await SecureStorage.SetAsync("SSFTW" + prodID, "true");
                    return true;
                }
            }
            catch (InAppBillingPurchaseException ex)
            {
                Utilities.Log("Error: " + ex);
                // Issue with purchase, check ex.PurchaseError for more info

            }
            catch (Exception ex)
            {
                Utilities.Log("Issue connecting: " + ex);
                return false;
            }
            finally
            {
                // Runs on every path out of the try block, including the early returns and the
                // caught exceptions.
                await billing.DisconnectAsync();
            }

            return false;
        }

        /// <summary>
        /// Review flags are stored as lowercase "true" or "false"; a missing key reads as false.
        /// </summary>
        static async public Task<bool> CalledToReview()
        {

            return (await SecureStorage.GetAsync("CalledToReview")) == "true"; ;
        }

        static async public Task SetCalledToReview(bool val)
        {

            await SecureStorage.SetAsync("CalledToReview", val.ToString().ToLower());
        }



        static async public Task<bool> CalledToReview2()
        {
            return (await SecureStorage.GetAsync("CalledToReview2")) == "true"; ;
        }

        static async public Task SetCalledToReview2(bool val)
        {

            await SecureStorage.SetAsync("CalledToReview2", val.ToString().ToLower());
        }



        /// <summary>
        /// Only a positive answer is cached. A false result writes nothing, so the next IsUnlocked
        /// call asks the store again.
        /// </summary>
        static async public Task<bool> CheckPurchase(string prodID)
        {

            if (Constants.TestMode)
            {
                await SecureStorage.SetAsync("SSFTW" + prodID, "true");
                return true;
            }


            var yes = await WasItemPurchased(prodID);
            if (yes)
            {
                await SecureStorage.SetAsync("SSFTW" + prodID, "true");
            }
            return yes;
        }


        /// <summary>
        /// Counts the product as owned when any returned purchase has this ID and is Purchased,
        /// PurchasedAndAcknowledged or PendingCompletion. A failed connection or query reads as not
        /// purchased.
        /// </summary>
        static async Task<bool> WasItemPurchased(string productId)
        {

            var billing = CrossInAppBilling.Current;
            try
            {
                // try to connect
                if (!await billing.ConnectAsync())
                {
                    return false;
                }

                // get the purchases
                var purchases = await CrossInAppBilling.Current.GetPurchasesAsync(Plugin.InAppBilling.ItemType.InAppPurchase);

                // check for null just to be safe
                if (purchases?.Any(p => p.ProductId == productId && (p.State == PurchaseState.PurchasedAndAcknowledged || p.State == PurchaseState.Purchased || p.State == PurchaseState.PendingCompletion)) ?? false)
                {
                    //Purchase restored. Allow usage.

                    return true;
                }
            }
            catch (InAppBillingPurchaseException ex)
            {
                Utilities.Log("Error: " + ex);
                // Issue with purchase, check ex.PurchaseError for more info

            }
            catch (Exception) { }
            finally
            {
                await billing.DisconnectAsync();
            }

            return false;
        }
    }
}
