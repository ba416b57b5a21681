/*
 * Converts a string with the Transform method of a Markdown object and returns that result, for
 * one-way bindings. A Markdown assigned to the converter takes precedence. Otherwise a default
 * instance is created on first use and reused by that converter.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace Live.Stand.WPF
{
    public class TextToFlowDocumentConverter : DependencyObject, IValueConverter
    {
        #region System.Windows.DependencyProperty Markdown

        /// <summary>
        /// As a dependency property it can be set or bound where the converter is declared as a
        /// resource.
        /// </summary>
        public static readonly DependencyProperty MarkdownProperty = DependencyProperty.Register(
            "Markdown",
            typeof(Markdown),
            typeof(TextToFlowDocumentConverter),
            new PropertyMetadata(default(Markdown)));

        public Markdown Markdown
        {
            get => (Markdown)GetValue(MarkdownProperty);
            set => SetValue(MarkdownProperty, value);
        }

        #endregion

        #region Implementation of IValueConverter

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Null input yields null without any transform.
            if (value == null)
            {
                return null;
            }

            // A value that is not a string fails this cast with an InvalidCastException.
            var text = (string)value;
            return (this.Markdown ?? this.mMarkdown.Value).Transform(text);
        }

        /// <summary>
        /// Created only if Convert runs while Markdown is unset; Lazy makes that happen at most
        /// once per converter.
        /// </summary>
        private readonly Lazy<Markdown> mMarkdown = new Lazy<Markdown>(() => new Markdown());

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Converting back throws, so the binding must be one-way.
            throw new NotImplementedException();
        }

        #endregion
    }
}
