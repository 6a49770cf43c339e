// Stand-in for FFImageLoading.Svg.Forms: an SVG image view with the colour replacement map the
// app sets; nothing is drawn here.
using System.Collections.Generic;
using FFImageLoading.Forms;
using Xamarin.Forms;

namespace FFImageLoading.Svg.Forms
{
    public class SvgCachedImage : CachedImage
    {
        public static readonly BindableProperty ReplaceStringMapProperty = BindableProperty.Create(nameof(ReplaceStringMap), typeof(Dictionary<string, string>), typeof(SvgCachedImage));

        public Dictionary<string, string> ReplaceStringMap { get => (Dictionary<string, string>)GetValue(ReplaceStringMapProperty); set => SetValue(ReplaceStringMapProperty, value); }
    }
}
