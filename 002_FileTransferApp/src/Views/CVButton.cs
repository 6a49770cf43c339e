/*
 * Wraps a Forms Button in a ContentView. Text, FGColor and BGColor copy each new value into the
 * inner Button from their propertyChanged callbacks. CommandTapped is read again on every click.
 * Icon and Type are plain bindable values read through GetValue.
 */
using System.Windows.Input;
using Xamarin.Forms;

namespace FileTransferApp.Views
{
    public enum CVButtonType { NoIcon, IcontRight, IcontCenter }

    /// <summary>The app's button: text, colours and an icon name; a tap runs CommandTapped with the
    /// inner Button as parameter.</summary>
    public class CVButton : ContentView
    {
        public static readonly BindableProperty CommandTappedProperty = BindableProperty.Create(nameof(CommandTapped), typeof(ICommand), typeof(CVButton));
        public static readonly BindableProperty TextProperty = BindableProperty.Create(nameof(Text), typeof(string), typeof(CVButton), propertyChanged: (b, o, n) => ((CVButton)b).button.Text = (string)n);
        /// <summary>
        /// propertyChanged fires only when the value changes from the current one, so the White and
        /// Gray defaults never reach the inner Button; the Button keeps its own colours until
        /// FGColor or BGColor is set to a different value.
        /// </summary>
        public static readonly BindableProperty FGColorProperty = BindableProperty.Create(nameof(FGColor), typeof(Color), typeof(CVButton), Color.White, propertyChanged: (b, o, n) => ((CVButton)b).button.TextColor = (Color)n);
        public static readonly BindableProperty BGColorProperty = BindableProperty.Create(nameof(BGColor), typeof(Color), typeof(CVButton), Color.Gray, propertyChanged: (b, o, n) => ((CVButton)b).button.BackgroundColor = (Color)n);
        public static readonly BindableProperty IconProperty = BindableProperty.Create(nameof(Icon), typeof(string), typeof(CVButton));
        public static readonly BindableProperty TypeProperty = BindableProperty.Create(nameof(Type), typeof(CVButtonType), typeof(CVButton), CVButtonType.NoIcon);

        public ICommand CommandTapped { get => (ICommand)GetValue(CommandTappedProperty); set => SetValue(CommandTappedProperty, value); }
        public string Text { get => (string)GetValue(TextProperty); set => SetValue(TextProperty, value); }
        public Color FGColor { get => (Color)GetValue(FGColorProperty); set => SetValue(FGColorProperty, value); }
        public Color BGColor { get => (Color)GetValue(BGColorProperty); set => SetValue(BGColorProperty, value); }
        public string Icon { get => (string)GetValue(IconProperty); set => SetValue(IconProperty, value); }
        public CVButtonType Type { get => (CVButtonType)GetValue(TypeProperty); set => SetValue(TypeProperty, value); }

        /// <summary>
        /// The field initialiser creates the Button before the constructor body runs, so the
        /// property callbacks above always find it.
        /// </summary>
        private readonly Button button = new Button();

        public CVButton()
        {
            button.Clicked += (s, e) =>
            {
                // With no command, or when CanExecute returns false, the click does nothing.
                if (CommandTapped?.CanExecute(button) ?? false)
                    CommandTapped.Execute(button);
            };
            Content = button;
        }
    }
}
