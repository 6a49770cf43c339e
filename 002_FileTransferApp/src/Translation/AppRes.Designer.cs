namespace FileTransferApp.Translation {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class AppRes {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal AppRes() {
        }
        
        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("FileTransferApp.Translation.AppRes", typeof(AppRes).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static string v10Filesselected {
            get {
                return ResourceManager.GetString("v10Filesselected", resourceCulture);
            }
        }
        
        public static string v10Selected {
            get {
                return ResourceManager.GetString("v10Selected", resourceCulture);
            }
        }
        
        public static string v1555FilesSelcted {
            get {
                return ResourceManager.GetString("v1555FilesSelcted", resourceCulture);
            }
        }
        
        public static string v1555FilesSelcted1 {
            get {
                return ResourceManager.GetString("v1555FilesSelcted1", resourceCulture);
            }
        }
        
        public static string v1555fileswereexcludedunlockfullversiontoliftalllimitations {
            get {
                return ResourceManager.GetString("v1555fileswereexcludedunlockfullversiontoliftalllimitations", resourceCulture);
            }
        }
        
        public static string v1Adssponsored {
            get {
                return ResourceManager.GetString("v1Adssponsored", resourceCulture);
            }
        }
        
        public static string v1Anewerversionisavailable {
            get {
                return ResourceManager.GetString("v1Anewerversionisavailable", resourceCulture);
            }
        }
        
        public static string v1Areyousure {
            get {
                return ResourceManager.GetString("v1Areyousure", resourceCulture);
            }
        }
        
        public static string v1Cancel {
            get {
                return ResourceManager.GetString("v1Cancel", resourceCulture);
            }
        }
        
        public static string v1Close {
            get {
                return ResourceManager.GetString("v1Close", resourceCulture);
            }
        }
        
        public static string v1ContactUs {
            get {
                return ResourceManager.GetString("v1ContactUs", resourceCulture);
            }
        }
        
        public static string v1Continue {
            get {
                return ResourceManager.GetString("v1Continue", resourceCulture);
            }
        }
        
        public static string v1EnterCode {
            get {
                return ResourceManager.GetString("v1EnterCode", resourceCulture);
            }
        }
        
        public static string v1FilesReceived {
            get {
                return ResourceManager.GetString("v1FilesReceived", resourceCulture);
            }
        }
        
        public static string v1FilesSent {
            get {
                return ResourceManager.GetString("v1FilesSent", resourceCulture);
            }
        }
        
        public static string v1Filetransfersmayconsumeallofyourdatalimit {
            get {
                return ResourceManager.GetString("v1Filetransfersmayconsumeallofyourdatalimit", resourceCulture);
            }
        }
        
        public static string v1FreeVersionLimitation {
            get {
                return ResourceManager.GetString("v1FreeVersionLimitation", resourceCulture);
            }
        }
        
        public static string v1Fromthesendingphone {
            get {
                return ResourceManager.GetString("v1Fromthesendingphone", resourceCulture);
            }
        }
        
        public static string v1InvalidCode {
            get {
                return ResourceManager.GetString("v1InvalidCode", resourceCulture);
            }
        }
        
        public static string v1Maximumfilesize10MB {
            get {
                return ResourceManager.GetString("v1Maximumfilesize10MB", resourceCulture);
            }
        }
        
        public static string v1Maximumof20filespertransfer {
            get {
                return ResourceManager.GetString("v1Maximumof20filespertransfer", resourceCulture);
            }
        }
        
        public static string v1Next {
            get {
                return ResourceManager.GetString("v1Next", resourceCulture);
            }
        }
        
        public static string v1No {
            get {
                return ResourceManager.GetString("v1No", resourceCulture);
            }
        }
        
        public static string v1NoAds {
            get {
                return ResourceManager.GetString("v1NoAds", resourceCulture);
            }
        }
        
        public static string v1NotConnected {
            get {
                return ResourceManager.GetString("v1NotConnected", resourceCulture);
            }
        }
        
        public static string v1Ok {
            get {
                return ResourceManager.GetString("v1Ok", resourceCulture);
            }
        }
        
        public static string v1Onthedestinationphonepleaseinstallthisappandselectthereceive {
            get {
                return ResourceManager.GetString("v1Onthedestinationphonepleaseinstallthisappandselectthereceive", resourceCulture);
            }
        }
        
        public static string v1Permissions {
            get {
                return ResourceManager.GetString("v1Permissions", resourceCulture);
            }
        }
        
        public static string v1Pleaseallowthisapptoaccessyourfilesaccessisneededtostartthet {
            get {
                return ResourceManager.GetString("v1Pleaseallowthisapptoaccessyourfilesaccessisneededtostartthet", resourceCulture);
            }
        }
        
        public static string v1Pleaseselectfilestoproceed {
            get {
                return ResourceManager.GetString("v1Pleaseselectfilestoproceed", resourceCulture);
            }
        }
        
        public static string v1Pleasetryagain {
            get {
                return ResourceManager.GetString("v1Pleasetryagain", resourceCulture);
            }
        }
        
        public static string v1Pleaseupgradetolatestversion {
            get {
                return ResourceManager.GetString("v1Pleaseupgradetolatestversion", resourceCulture);
            }
        }
        
        public static string v1PressNexttocontinue {
            get {
                return ResourceManager.GetString("v1PressNexttocontinue", resourceCulture);
            }
        }
        
        public static string v1Previous {
            get {
                return ResourceManager.GetString("v1Previous", resourceCulture);
            }
        }
        
        public static string v1PrivacyPolicy {
            get {
                return ResourceManager.GetString("v1PrivacyPolicy", resourceCulture);
            }
        }
        
        public static string v1Receive {
            get {
                return ResourceManager.GetString("v1Receive", resourceCulture);
            }
        }
        
        public static string v1Receiving {
            get {
                return ResourceManager.GetString("v1Receiving", resourceCulture);
            }
        }
        
        public static string v1SelectAll {
            get {
                return ResourceManager.GetString("v1SelectAll", resourceCulture);
            }
        }
        
        public static string v1SelectFiles {
            get {
                return ResourceManager.GetString("v1SelectFiles", resourceCulture);
            }
        }
        
        public static string v1SendFiles {
            get {
                return ResourceManager.GetString("v1SendFiles", resourceCulture);
            }
        }
        
        public static string v1Sending {
            get {
                return ResourceManager.GetString("v1Sending", resourceCulture);
            }
        }
        
        public static string v1Sending555filesfinished {
            get {
                return ResourceManager.GetString("v1Sending555filesfinished", resourceCulture);
            }
        }
        
        public static string v1SendMessage {
            get {
                return ResourceManager.GetString("v1SendMessage", resourceCulture);
            }
        }
        
        public static string v1SendPhotos {
            get {
                return ResourceManager.GetString("v1SendPhotos", resourceCulture);
            }
        }
        
        public static string v1SendVideos {
            get {
                return ResourceManager.GetString("v1SendVideos", resourceCulture);
            }
        }
        
        public static string v1Successfullyreceived555files {
            get {
                return ResourceManager.GetString("v1Successfullyreceived555files", resourceCulture);
            }
        }
        
        public static string v1ThisMobileisnotconnectedtotheinternet {
            get {
                return ResourceManager.GetString("v1ThisMobileisnotconnectedtotheinternet", resourceCulture);
            }
        }
        
        public static string v1TimeElapsed {
            get {
                return ResourceManager.GetString("v1TimeElapsed", resourceCulture);
            }
        }
        
        public static string v1TimeElapsed1 {
            get {
                return ResourceManager.GetString("v1TimeElapsed1", resourceCulture);
            }
        }
        
        public static string v1TotalSize {
            get {
                return ResourceManager.GetString("v1TotalSize", resourceCulture);
            }
        }
        
        public static string v1TotalTime {
            get {
                return ResourceManager.GetString("v1TotalTime", resourceCulture);
            }
        }
        
        public static string v1TransferwillbeCanceled {
            get {
                return ResourceManager.GetString("v1TransferwillbeCanceled", resourceCulture);
            }
        }
        
        public static string v1Unlimitednumberoffilesselected {
            get {
                return ResourceManager.GetString("v1Unlimitednumberoffilesselected", resourceCulture);
            }
        }
        
        public static string v1UnlimitedSizeoffilesselected {
            get {
                return ResourceManager.GetString("v1UnlimitedSizeoffilesselected", resourceCulture);
            }
        }
        
        public static string v1Unlock {
            get {
                return ResourceManager.GetString("v1Unlock", resourceCulture);
            }
        }
        
        public static string v1Unlock199 {
            get {
                return ResourceManager.GetString("v1Unlock199", resourceCulture);
            }
        }
        
        public static string v1UnlockUnlimited {
            get {
                return ResourceManager.GetString("v1UnlockUnlimited", resourceCulture);
            }
        }
        
        public static string v1Yes {
            get {
                return ResourceManager.GetString("v1Yes", resourceCulture);
            }
        }
        
        public static string v1YouarenotonWiFi {
            get {
                return ResourceManager.GetString("v1YouarenotonWiFi", resourceCulture);
            }
        }
        
        public static string v2FreeVersionLimitation {
            get {
                return ResourceManager.GetString("v2FreeVersionLimitation", resourceCulture);
            }
        }
        
        public static string v2PleaseConnecttotheinternetthentapthenextbutton {
            get {
                return ResourceManager.GetString("v2PleaseConnecttotheinternetthentapthenextbutton", resourceCulture);
            }
        }
        
        public static string v2Uponenteringreferencenumberontheotherdeviceyourfileswillbeup {
            get {
                return ResourceManager.GetString("v2Uponenteringreferencenumberontheotherdeviceyourfileswillbeup", resourceCulture);
            }
        }
        
        public static string v3IfyoulikethisAppPleaserateitItwillnottakemorethanoneminuteTh {
            get {
                return ResourceManager.GetString("v3IfyoulikethisAppPleaserateitItwillnottakemorethanoneminuteTh", resourceCulture);
            }
        }
        
        public static string v3RateThisApp {
            get {
                return ResourceManager.GetString("v3RateThisApp", resourceCulture);
            }
        }
        
        public static string v4ContactsPermission {
            get {
                return ResourceManager.GetString("v4ContactsPermission", resourceCulture);
            }
        }
        
        public static string v4ContactsReceived {
            get {
                return ResourceManager.GetString("v4ContactsReceived", resourceCulture);
            }
        }
        
        public static string v4Help {
            get {
                return ResourceManager.GetString("v4Help", resourceCulture);
            }
        }
        
        public static string v4Pleaseallowthisapptoaccessyour {
            get {
                return ResourceManager.GetString("v4Pleaseallowthisapptoaccessyour", resourceCulture);
            }
        }
        
        public static string v4Received0contacts {
            get {
                return ResourceManager.GetString("v4Received0contacts", resourceCulture);
            }
        }
        
        public static string v4SendContacts {
            get {
                return ResourceManager.GetString("v4SendContacts", resourceCulture);
            }
        }
        
        public static string v5Didyoulikethisapp {
            get {
                return ResourceManager.GetString("v5Didyoulikethisapp", resourceCulture);
            }
        }

        public static string v5Feedback
        {
            get
            {
                return ResourceManager.GetString("v5Feedback", resourceCulture);
            }
        }

        public static string v5Pleasetakeaminutetoratetheapp {
            get {
                return ResourceManager.GetString("v5Pleasetakeaminutetoratetheapp", resourceCulture);
            }
        }
        
        public static string v5Thanksforyourfeedback {
            get {
                return ResourceManager.GetString("v5Thanksforyourfeedback", resourceCulture);
            }
        }
        
        public static string v5Weareworkingtoimproveit {
            get {
                return ResourceManager.GetString("v5Weareworkingtoimproveit", resourceCulture);
            }
        }
    }
}
