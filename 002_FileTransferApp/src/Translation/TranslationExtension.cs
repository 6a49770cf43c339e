/*
 * Supplies localized text to XAML: the markup sets Text to a resource key, and ProvideValue looks
 * that key up in the AppRes resources, returning the key itself when no string is found and an
 * empty string when no key is set.
 */
using System;
using System.Reflection;
using System.Resources;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace FileTransferApp.Translation
{
	/// <summary>
	/// Translation extension usage
	/// xmlns:translation="clr-namespace:FileTransferApp.Translation;assembly=FileTransferApp"
	/// Text="{translation:Translation StringIDE}"
	/// </summary>
	[ContentProperty("Text")]
	public class TranslationExtension : IMarkupExtension
	{
		const string ResourceId = "FileTransferApp.Translation.AppRes";

		private static readonly Lazy<ResourceManager> resmgr = new Lazy<ResourceManager>(
		() => new ResourceManager(ResourceId, typeof(TranslationExtension).GetTypeInfo().Assembly));

		public string Text { get; set; }

		public object ProvideValue(IServiceProvider serviceProvider)
		{
			if (Text == null)
			{
				return "";
			}

			// A null Culture makes the lookup use the current UI culture.
			var ci = AppRes.Culture;
			var translation = resmgr.Value.GetString(Text, ci);

			if (translation == null)
			{
				translation = Text;
			}

			return translation;
		}
	}
}
