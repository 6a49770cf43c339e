namespace FileTransferApp.Helpers
{
    public static class Constants
    {
        public const bool IsDev = false;
        /// <summary>True would pass every purchase check; it stays false.</summary>
        public const bool TestMode = false;
        /// <summary>Skips downloading a file that already exists at the destination.</summary>
        public const bool OptimizedMode = false;
        public const int MaxActiveTransferTasks = 3;
        public const string BucketName = "tc2photos";
        public const string AWSIdentityPoolID = "us-west-2:00000000-0000-0000-0000-000000000000";
        public const int ANDROID_PERM_STORAGE_REQCODE = 1001;
        public const int ANDROID_PERM_CONTACTS_REQCODE = 1002;

        public enum MSGS { SettingsLoaded, PermissionGranted, StartUpload, UploadFinished, ReceiveFinished }

        /// <summary>Keys in secure storage.</summary>
        public enum SS { CurrentJobID, Rated }

        public enum ProductID { unlockunlimited }

        /// <summary>Remote settings; XXX stands for the platform name.</summary>
        public enum Settings
        {
            FTW_XXX_AskToUpgrade,
            FTW_XXX_FreePercent,
            FTW_XXX_PaidCountries,
            FTW_XXX_CollectReviews,
            FTW_XXX_ShowCat,
            FTW_XXX_ShowAds,
            FTW_XXX_UseFAN,
            FTW_XXX_ExtensiveErrorLog
        }

        public static class Ads
        {
            public const string Facebook_Interstitial_Placement = "FAN_INTERSTITIAL_PLACEMENT";
            public const string Google_Interstitial_AdUnit = "GOOGLE_INTERSTITIAL_AD_UNIT";
        }
    }
}
