using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace FileTransferApp.ViewModels.Utils
{
    /// <summary>One group of a grouped list, with the key it is shown under.</summary>
    public class Grouping<K, T> : ObservableCollection<T>
    {
        public K Key { get; }

        public Grouping(K key, IEnumerable<T> items) : base(items)
        {
            Key = key;
        }
    }
}
