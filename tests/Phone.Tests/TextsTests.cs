/*
 * Checks that every public static string of AppRes has text, compares a few known values, and
 * checks that TranslationExtension resolves a key to its text.
 */
using System.Linq;
using System.Reflection;
using FileTransferApp.Translation;
using Xunit;

namespace Phone.Tests
{
    public class TextsTests
    {
        [Fact]
        public void P12_EveryAppResTextComesFromTheResources()
        {
            // The properties are found by reflection, and a null or whitespace value counts as
            // missing.
            var missing = typeof(AppRes).GetProperties(BindingFlags.Public | BindingFlags.Static)
                .Where(p => p.PropertyType == typeof(string))
                .Where(p => string.IsNullOrWhiteSpace((string)p.GetValue(null)))
                .Select(p => p.Name).ToList();
            Assert.Empty(missing);
            Assert.Equal("555 Files Selected", AppRes.v1555FilesSelcted);
            Assert.Equal("Successfully received 555 files", AppRes.v1Successfullyreceived555files);
            Assert.Equal("Received 0 contacts", AppRes.v4Received0contacts);
            // ProvideValue is given null for the service provider.
            Assert.Equal("Rate This App", new TranslationExtension { Text = "v3RateThisApp" }.ProvideValue(null));
        }
    }
}
