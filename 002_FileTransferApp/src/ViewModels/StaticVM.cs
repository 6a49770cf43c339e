/*
 * Holds app-wide state that the page view models read and write: the transfer type, the current
 * job, theme colors, the picked files, the cached contact groups and counters. Setting either
 * counter stores the value and then invokes OnUpdate, so a listener is told of each change. The
 * color maps are derived on each read from the matching Color. ContactsList flattens the grouped
 * Contacts into one list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using FileTransferApp.Helpers;
using FileTransferApp.Models;
using FileTransferApp.ViewModels.Utils;
using FileTransferApp.ViewModels.ViewPages;
using CVData.Contracts.Models;
using CVData.Contracts.Models.S3;
using System.Collections.ObjectModel;
using Xamarin.Forms;

namespace FileTransferApp.ViewModels
{
    public static class StaticVM
    {
        public static TransferType TransferType { get; set; }
        public static S3JobData CurrentJob { get; internal set; }
        public static Color DarkColor { get; set; }
        public static Color LightColor { get; set; }
        public static Color HCColor { get; set; }
        public static FileType FileTransferType { get; set; }
        /// <summary>
        /// Each map is rebuilt on every read. ToHex gives "#AARRGGBB", so Substring(3) drops the
        /// "#" and the alpha byte and passes "RRGGBB" to CVColors.
        /// </summary>
        public static Dictionary<string, string> DarkColorMap => CVColors.ReplaceMapColorBtnBG(DarkColor.ToHex().Substring(3));
        public static Dictionary<string, string> LightColorMap => CVColors.ReplaceMapColorBtnBG(LightColor.ToHex().Substring(3));
        public static Dictionary<string, string> HCColorMap => CVColors.ReplaceMapColorBtnBG(HCColor.ToHex().Substring(3));
        public static Dictionary<string, string> GrayColorMap => CVColors.ReplaceMapColorBtnBG(Color.Gray.ToHex().Substring(3));

        private static int _NoOfFilesUploaded { get; set; }
        public static int NoOfFilesUploaded
        {
            get => _NoOfFilesUploaded;
            set
            {
                _NoOfFilesUploaded = value;
                // Fires on every set, even when the value is unchanged. It does nothing while no
                // listener is assigned.
                OnUpdate?.Invoke();
            }
        }

        private static int _NoOfFilesReceived { get; set; }
        public static int NoOfFilesReceived
        {
            get => _NoOfFilesReceived;
            set
            {
                _NoOfFilesReceived = value;
                OnUpdate?.Invoke();
            }
        }

        /// <summary>
        /// ChooseFilesVM assigns a new collection here rather than editing this one, so a binding
        /// to an earlier instance does not see later picks.
        /// </summary>
        public static ObservableCollection<FileVM> Files { get; set; } = new ObservableCollection<FileVM>();
        /// <summary>
        /// Stays null until PickContactsVM first loads contacts, and null is how that page tells
        /// that they are not loaded yet.
        /// </summary>
        public static ObservableCollection<Grouping<string, ContactVM>> Contacts { get; set; } = null;
        public static Action OnUpdate { get; set; }

        public static char LastJobType { get; internal set; }
        public static bool OkNonWifi { get; internal set; }
        public static bool PickingFiles { get; internal set; }
        

        /// <summary>
        /// Builds a new list on every read and returns an empty one when Contacts is null. The
        /// ContactVM items are the same objects held in Contacts, so setting Selected through this
        /// list changes the grouped data.
        /// </summary>
        public static List<ContactVM> ContactsList { get {
                var list = new List<ContactVM>();
                StaticVM.Contacts?.ToList().ForEach(x => { x.ToList().ForEach(y => list.Add(y)); });

                return list;
            } }

        public static bool AskToRate { get; internal set; }
    }
}
