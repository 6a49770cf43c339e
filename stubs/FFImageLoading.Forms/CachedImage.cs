// Stand-in for FFImageLoading.Forms: an image view that keeps its source address as written
// (for example resource://FileTransferApp.GFX.tcv.png); nothing is drawn here.
using Xamarin.Forms;

namespace FFImageLoading.Forms
{
    public class CachedImage : View
    {
        public static readonly BindableProperty SourceProperty = BindableProperty.Create(nameof(Source), typeof(string), typeof(CachedImage));

        public string Source { get => (string)GetValue(SourceProperty); set => SetValue(SourceProperty, value); }
    }
}
