/*
 * Modal contact form whose XAML binds to the page's own commands: Close pops the modal, and Send
 * reads the email and message entries. Two exact keywords typed in the email field write "true" or
 * "false" to a product-keyed SecureStorage entry and show a message without sending anything. Any
 * other input must pass the email check and have a non-empty message before a SendEmailData is
 * passed to CVDataClient.SendEmailAsync. The modal closes only after a successful send.
 */
using FFImageLoading;
using FileTransferApp.Helpers;
using FileTransferApp.Helpers.Utils;
using FileTransferApp.ViewModels;
using System;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Essentials;
using CVData.Contracts.Models;
using FileTransferApp.Helpers.Extensions;

namespace FileTransferApp.Pages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ContactUsModal : ContentPage
    {
        public ICommand CloseCMD => new Command(Close);
        void Close(object obj)
        {
            Navigation.PopModalAsync();
        }

        public ICommand SendCMD => new Command(Send);
        async void Send(object obj)
        {
            // The match is exact and case-sensitive, so "Unlock" falls through to the email check;
            // this branch also resets both CVBilling review flags to false.
            if(txtEmail.Text == "unlock")
            {
                await SecureStorage.SetAsync($"SSFTW{Constants.ProductID.unlockunlimited}", "true");
                await CVBilling.SetCalledToReview(false);
                await CVBilling.SetCalledToReview2(false);

                await Utilities.ShowMessageAsync("Unlocked", "Invalid email or message", "Ok");
                return;
            }

            if (txtEmail.Text == "lock")
            {
                // Only the storage entry changes here; the review flags are left as they are.
                await SecureStorage.SetAsync($"SSFTW{Constants.ProductID.unlockunlimited}", "false");

                await Utilities.ShowMessageAsync("Locked", "Invalid email or message", "Ok");
                return;
            }

            if(!txtEmail.Text.IsValidEmail() || string.IsNullOrEmpty(txtMsg.Text))
            {
                await Utilities.ShowMessageAsync("Please provide a vaild email address and message", "Invalid email or message", "Ok");
                return;
            }else{
                //Send email using CVDataClient
                SendEmailData emailData = new SendEmailData
                {
                    Attachments= new AttachmentData[0],
                    Body = txtMsg.Text,
                    ToEmail = "support@filetransfer.example",
                    Subject = $"File Transfer Wizard - Contact us",
                    FromDisplayName = txtEmail.Text,
                    FromEmail = "noreply@filetransfer.example",
                    ToDisplayName = "Support Admin"
                };

                // A null result is the only failure checked; the modal stays open with the typed
                // text kept so the user can retry.
                if (await CVDataClient.SendEmailAsync(emailData) == null)
                {
                    await Utilities.ShowMessageAsync("Your message could not be sent, please try again later", "Error", "Ok");
                    return;
                }
                await Utilities.ShowMessageAsync("Your message was sent, we will get back to you within 24 hours", "Thank you", "Ok");

                await Navigation.PopModalAsync();
            }
        }
        public ContactUsModal()
        {
            InitializeComponent();
            // Setting the page as its own binding context lets the XAML reach CloseCMD and
            // SendCMD.
            BindingContext = this;
        }
    }
}
