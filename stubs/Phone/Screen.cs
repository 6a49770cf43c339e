// Part of the phone stand-in: a plain text screen. After each change it prints the current screen
// (the top modal page, else the view inside the main page): labels, entries, buttons, list rows,
// the busy sign, notes and any open alert or prompt, each thing that can be used numbered. It reads lines:
// a number taps, "N some text" types into entry N, the words of a button tap it, "q" quits.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using FFImageLoading.Forms;
using FileTransferApp.Pages;
using FileTransferApp.ViewModels;
using FileTransferApp.Views;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace Phone
{
    public class Screen
    {
        class Prompt
        {
            public string Text;
            public string[] Options;
            public Action<int> Answer;
        }

        class Item
        {
            public string Label;
            public Action<string> Use;
        }

        readonly List<Prompt> prompts = new List<Prompt>();
        readonly List<Item> items = new List<Item>();
        readonly List<string> notes = new List<string>();
        readonly HashSet<Page> shown = new HashSet<Page>();
        readonly TextWriter output;
        string last = "";

        public Screen(TextWriter output)
        {
            this.output = output;
            // An alert gets a question with Accept as option 0 and Cancel as option 1, and only
            // option 0 counts as accepted; an alert without Cancel offers Accept alone.
            MessagingCenter.Subscribe<Page, AlertArguments>(this, Page.AlertSignalName, (page, alert) =>
            {
                var options = alert.Cancel == null ? new[] { alert.Accept } : new[] { alert.Accept, alert.Cancel };
                Ask(alert.Title + ": " + alert.Message, options, answer => alert.SetResult(answer == 0));
            });
        }

        /// <summary>Shows a question over the screen until one of its options is chosen.</summary>
        public void Ask(string text, string[] options, Action<int> answer) =>
            prompts.Add(new Prompt { Text = text, Options = options, Answer = answer });

        /// <summary>Shows a line of text (a snackbar) until the user's next command.</summary>
        public void Note(string text) => notes.Add(text);

        Page TopPage
        {
            get
            {
                var main = Application.Current.MainPage;
                return main.Navigation.ModalStack.LastOrDefault() ?? main;
            }
        }

        /// <summary>Gives each page shown what a platform would: enabled, and Appearing once.</summary>
        void Show(Page page)
        {
            if (!shown.Add(page)) return;
            typeof(VisualElement).GetProperty("IsPlatformEnabled", System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).SetValue(page, true);
            page.SendAppearing();
        }

        /// <summary>Builds the current screen; prints it when it changed.</summary>
        public void Refresh()
        {
            if (Application.Current?.MainPage == null) return;
            Show(Application.Current.MainPage);
            var top = TopPage;
            Show(top);
            // Pages that have left the modal stack are forgotten without getting Disappearing,
            // unlike Xamarin.Forms, which sends it. If such a page is shown again, it gets
            // Appearing once more.
            shown.RemoveWhere(p => p != Application.Current.MainPage && !Application.Current.MainPage.Navigation.ModalStack.Contains(p));
            items.Clear();
            var lines = new List<string>();
            Element content = top;
            if (top is CVMain main)
            {
                var grid = main.FindByName<Grid>("gridCurrentView");
                content = grid.Children.FirstOrDefault();
                if (CVMainVM.Singleton?.Busy == true) lines.Add("(busy)");
            }
            lines.Insert(0, "==== " + (content?.GetType().Name ?? top.GetType().Name) + " ====");
            lines.AddRange(notes.Select(n => "(note) " + n));
            if (prompts.Any())
            {
                var prompt = prompts[0];
                lines.Add("? " + prompt.Text);
                for (int i = 0; i < prompt.Options.Length; i++)
                {
                    var choice = i;
                    Add(lines, prompt.Options[i], _ => { prompts.Remove(prompt); prompt.Answer(choice); });
                }
            }
            else if (content != null)
                Walk(content, lines);
            var text = string.Join(Environment.NewLine, lines);
            if (text == last) return;
            last = text;
            output.WriteLine(text);
            output.WriteLine("----");
            output.Flush();
        }

        void Add(List<string> lines, string label, Action<string> use)
        {
            items.Add(new Item { Label = label, Use = use });
            lines.Add($"[{items.Count}] {label}");
        }

        void Walk(Element element, List<string> lines)
        {
            if (element is VisualElement visual && !visual.IsVisible) return;
            switch (element)
            {
                case CVButton cvButton:
                    if (cvButton.IsEnabled) Add(lines, cvButton.Text, _ => ((IButtonController)cvButton.Content).SendClicked());
                    return;
                case Button button:
                    if (button.IsEnabled) Add(lines, button.Text, _ => ((IButtonController)button).SendClicked());
                    return;
                case Entry entry:
                    // Typing only sets Text; Completed is never raised here, unlike a device's
                    // keyboard, which raises it on the return key.
                    Add(lines, $"{entry.Placeholder ?? "text"}: {entry.Text}", text => entry.Text = text);
                    return;
                case Editor editor:
                    Add(lines, $"{editor.Placeholder ?? "text"}: {editor.Text}", text => editor.Text = text);
                    return;
                case Label label:
                    if (string.IsNullOrEmpty(label.Text)) return;
                    var tap = label.GestureRecognizers.OfType<TapGestureRecognizer>().FirstOrDefault();
                    if (tap != null) Add(lines, label.Text, _ => tap.Command?.Execute(tap.CommandParameter));
                    else lines.Add(label.Text);
                    return;
                case ActivityIndicator indicator:
                    if (indicator.IsRunning) lines.Add("(busy)");
                    return;
                case ProgressBar progress:
                    lines.Add($"progress {progress.Progress:P0}");
                    return;
                case WebView web:
                    lines.Add("web page " + (web.Source as UrlWebViewSource)?.Url);
                    return;
                case ListView list:
                    WalkList(list, lines);
                    return;
            }
            foreach (var child in ((IElementController)element).LogicalChildren.ToList())
                Walk(child, lines);
        }

        void WalkList(ListView list, List<string> lines)
        {
            if (list.ItemsSource == null) return;
            foreach (var entry in list.ItemsSource)
            {
                if (list.IsGroupingEnabled)
                {
                    lines.Add("-- " + entry.GetType().GetProperty("Key")?.GetValue(entry) + " --");
                    foreach (var row in (IEnumerable)entry) Row(list, row, lines);
                }
                else Row(list, entry, lines);
            }
        }

        /// <summary>A row is what its template shows: labels, check boxes and image names.</summary>
        void Row(ListView list, object row, List<string> lines)
        {
            // Each row's cell is built anew from the template on every refresh, so rows always
            // show the current values of their items.
            var cell = (ViewCell)list.ItemTemplate.CreateContent();
            cell.BindingContext = row;
            var parts = new List<string>();
            Collect(cell.View, parts);
            // Tapping a row only sets SelectedItem, which raises ItemSelected; ItemTapped is never
            // raised here, unlike Xamarin.Forms on a device.
            Add(lines, string.Join(" ", parts), _ => list.SelectedItem = row);
        }

        void Collect(Element element, List<string> parts)
        {
            if (element is VisualElement visual && !visual.IsVisible) return;
            if (element is Label label && !string.IsNullOrEmpty(label.Text)) parts.Add(label.Text);
            if (element is CheckBox box) parts.Add(box.IsChecked ? "[x]" : "[ ]");
            if (element is CachedImage image && image.Source != null) parts.Add("<" + Path.GetFileNameWithoutExtension(image.Source.Split('.')[^2]) + ">");
            foreach (var child in ((IElementController)element).LogicalChildren)
                Collect(child, parts);
        }

        /// <summary>Carries out one line read from the user.</summary>
        public bool Command(string line)
        {
            line = line.Trim();
            if (line == "q") return false;
            notes.Clear();
            var space = line.IndexOf(' ');
            var head = space < 0 ? line : line.Substring(0, space);
            if (int.TryParse(head, out var number) && number >= 1 && number <= items.Count)
                items[number - 1].Use(space < 0 ? "" : line.Substring(space + 1));
            else
                items.FirstOrDefault(i => string.Equals(i.Label, line, StringComparison.OrdinalIgnoreCase))?.Use("");
            return true;
        }
    }
}
