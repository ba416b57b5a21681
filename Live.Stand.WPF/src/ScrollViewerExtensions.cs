/*
 * Fades the edges of a ScrollViewer's content through three attached properties and an opacity
 * mask. Changing FadedEdgeThickness hooks the viewer's ScrollChanged and SizeChanged events. The
 * first SizeChanged builds a blurred black inner border inside a clipped outer border whose alpha
 * comes from FadedEdgeOpacity, and puts it through a VisualBrush as the OpacityMask of the named
 * template part. Later size changes keep the outer border at the viewer's size. ScrollChanged
 * moves each inner margin so an edge fades only while content is still hidden beyond it. All
 * per-viewer state lives in one FadeSettings from the shared table, and handlers that run before
 * the mask exists return early.
 */
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace Live.Stand.WPF
{
    /// <summary>
    ///     Diese Erweiterungen bieten zusätzliche Features für den ScrollViewer.
    ///     https://www.codeproject.com/Articles/701279/Create-an-Epic-Fading-Scroll-ScrollViewer-Control
    /// </summary>
    public class ScrollViewerExtensions : DependencyObject
    {
        #region Konstanten

        /// <summary>
        /// The mask goes on the template element with this name; a template without it gets no
        /// fade, see SetOpacityMaskOfScrollContainer.
        /// </summary>
        private const string PartScrollPresenterContainerName = "PART_ScrollContentPresenterContainer";

        #endregion

        #region DependencyProperties

        /// <summary>
        /// Full width of the fade band, default 20; half of it becomes the inner border's margin
        /// and all of it the blur radius. Only this property's callback hooks the scroll and size
        /// events, so the fade starts only once this value changes on a viewer.
        /// </summary>
        public static readonly DependencyProperty FadedEdgeThicknessProperty =
            DependencyProperty.RegisterAttached(
                "FadedEdgeThickness",
                typeof(double),
                typeof(ScrollViewerExtensions),
                new PropertyMetadata(20.0, OnFadedEdgeThicknessChanged));

        /// <summary>
        /// Multiplier on the scrolled distance from an edge; larger values let the fade at that
        /// edge reach its full width after less scrolling, see
        /// CalculateNewMarginBasedOnOffsetFromEdge.
        /// </summary>
        public static readonly DependencyProperty FadedEdgeFalloffSpeedProperty =
            DependencyProperty.RegisterAttached(
                "FadedEdgeFalloffSpeed",
                typeof(double),
                typeof(ScrollViewerExtensions),
                new PropertyMetadata(4.0, OnFadedEdgeFalloffSpeedChanged));

        /// <summary>
        /// Opacity, from 0 to 1, of content outside the inner border, turned into the alpha of the
        /// outer border's background; the default 0 hides that content fully, while 1 makes the
        /// whole mask opaque and so shows no fade.
        /// </summary>
        public static readonly DependencyProperty FadedEdgeOpacityProperty =
            DependencyProperty.RegisterAttached(
                "FadedEdgeOpacity",
                typeof(double),
                typeof(ScrollViewerExtensions),
                new PropertyMetadata(0.0, OnFadedEdgeOpacityChanged));

        #endregion

        #region Felder

        /// <summary>
        /// One FadeSettings per ScrollViewer, created by whichever change callback fires first for
        /// that viewer. The viewers are held weakly, so a closed view is freed with its settings.
        /// </summary>
        private static readonly ConditionalWeakTable<ScrollViewer, FadeSettings> Settings = new ConditionalWeakTable<ScrollViewer, FadeSettings>();

        #endregion

        #region öffentliche Methoden

        /// <summary>
        /// Getters and setters follow the attached property pattern so XAML can set these values on
        /// a ScrollViewer; they accept only ScrollViewer.
        /// </summary>
        public static void SetFadedEdgeThickness(ScrollViewer s, double value)
        {
            s.SetValue(FadedEdgeThicknessProperty, value);
        }

        public static double GetFadedEdgeThickness(ScrollViewer s)
        {
            return (double)s.GetValue(FadedEdgeThicknessProperty);
        }

        public static void SetFadedEdgeFalloffSpeed(ScrollViewer s, double value)
        {
            s.SetValue(FadedEdgeFalloffSpeedProperty, value);
        }

        public static double GetFadedEdgeFalloffSpeed(ScrollViewer s)
        {
            return (double)s.GetValue(FadedEdgeFalloffSpeedProperty);
        }

        public static void SetFadedEdgeOpacity(ScrollViewer s, double value)
        {
            s.SetValue(FadedEdgeOpacityProperty, value);
        }

        public static double GetFadedEdgeOpacity(ScrollViewer s)
        {
            return (double)s.GetValue(FadedEdgeOpacityProperty);
        }

        #endregion

        #region geschützte Action-Methoden

        /// <summary>
        /// Objects other than ScrollViewer are ignored. Otherwise the handlers are hooked and the
        /// thickness is stored, but the borders only pick it up on the next SizeChanged, which sets
        /// margin and blur radius from it.
        /// </summary>
        public static void OnFadedEdgeThicknessChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var scrollViewer = d as ScrollViewer;
            if (scrollViewer == null)
            {
                return;
            }

            var newValue = (double)e.NewValue;
            scrollViewer.ScrollChanged += FadingScrollViewer_ScrollChanged;
            scrollViewer.SizeChanged += FadingScrollViewer_SizeChanged;

            Settings.GetOrCreateValue(scrollViewer).FadedEdgeThickness = newValue;
        }

        /// <summary>
        /// The new speed is only used from the next ScrollChanged on; nothing is redrawn here.
        /// </summary>
        public static void OnFadedEdgeFalloffSpeedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var scrollViewer = d as ScrollViewer;
            if (scrollViewer == null)
            {
                return;
            }

            var newValue = (double)e.NewValue;
            Settings.GetOrCreateValue(scrollViewer).FadedEdgeFalloffSpeed = newValue;
        }

        public static void OnFadedEdgeOpacityChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var scrollViewer = d as ScrollViewer;
            if (scrollViewer == null)
            {
                return;
            }

            var newValue = (double)e.NewValue;
            var settings = Settings.GetOrCreateValue(scrollViewer);
            settings.FadedEdgeOpacity = newValue;
            // Once the mask is built, its outer border takes the new opacity as well.
            if (settings.OuterFadedBorder != null)
            {
                // Alpha is the opacity times 255, truncated by the byte cast, so 0.5 gives 127.
                settings.OuterFadedBorder.Background = new SolidColorBrush(Color.FromArgb((byte)(newValue * 255), 0, 0, 0));
            }
        }

        /// <summary>
        ///     Jedes mal, wenn der ScrollViewer gescrolled wird, wird das Event ausgehend um die Raender verige zu schieben.
        /// </summary>
        /// <param name="sender">Ausloesendes Objekt</param>
        /// <param name="e">Event Argumente</param>
        private static void FadingScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            var scrollViewer = sender as ScrollViewer;
            // Throws if the sender is not a ScrollViewer.
            var fadeSettings = Settings.GetOrCreateValue(scrollViewer ?? throw new System.InvalidOperationException());
            // Until the first SizeChanged has built the mask there is nothing to move.
            if (fadeSettings.InnerFadedBorder == null)
            {
                return;
            }

            // Each margin comes from how far the content reaches past that edge: top and left use
            // the offset itself, bottom and right the distance left to the end of the scrollable
            // range.
            var newTopMargin = CalculateNewMarginBasedOnOffsetFromEdge(scrollViewer, scrollViewer.VerticalOffset);
            var newBottomMargin = CalculateNewMarginBasedOnOffsetFromEdge(
                scrollViewer,
                scrollViewer.ScrollableHeight - scrollViewer.VerticalOffset);
            var newLeftMargin = CalculateNewMarginBasedOnOffsetFromEdge(scrollViewer, scrollViewer.HorizontalOffset);
            var newRightMargin = CalculateNewMarginBasedOnOffsetFromEdge(
                scrollViewer,
                scrollViewer.ScrollableWidth - scrollViewer.HorizontalOffset);
            // Thickness takes left, top, right, bottom in that order.
            fadeSettings.InnerFadedBorder.Margin = new Thickness(newLeftMargin, newTopMargin, newRightMargin, newBottomMargin);
        }

        /// <summary>
        ///     Feuert, wenn die Größe des ScrollViewers(sozusagen sein Sichtfenster) geändert wurde
        /// </summary>
        /// <param name="sender">Ausloesendes Objekt</param>
        /// <param name="e">Event Argumente</param>
        private static void FadingScrollViewer_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            var scrollViewer = sender as ScrollViewer;
            var fadeSettings = Settings.GetOrCreateValue(scrollViewer ?? throw new System.InvalidOperationException());
            // The mask is built once per viewer, on the first size change, after layout has
            // applied the template so that the part can be found.
            if (!fadeSettings.Initialized)
            {
                OnApplyTemplate(scrollViewer);
                fadeSettings.Initialized = true;
            }

            if (fadeSettings.OuterFadedBorder == null || fadeSettings.InnerFadedBorder == null ||
                fadeSettings.InnerFadedBorderEffect == null)
            {
                return;
            }

            // Ausserer Border bekommt die Groesse des Fensters
            fadeSettings.OuterFadedBorder.Width = e.NewSize.Width;
            fadeSettings.OuterFadedBorder.Height = e.NewSize.Height;
            // With thickness 20 this gives a margin of 10 on every side and a blur radius of 20,
            // so the blurred black fades out across the band; ScrollChanged later replaces this
            // margin per edge.
            var shrinkAmount = fadeSettings.FadedEdgeThickness / 2;

            // Innerer Border wird auf das volle Fenster eingestellt mit einem Margin von shrinkAmount
            // Radius des BlurEffect's des inneren Borders wird auch auf den Rand zurueckgelegt
            fadeSettings.InnerFadedBorder.Margin = new Thickness(shrinkAmount);
            fadeSettings.InnerFadedBorderEffect.Radius = fadeSettings.FadedEdgeThickness;
        }

        /// <summary>
        ///     Gibt die Dicke des Randes bzgl. des Randoffset's in Abhängigkeit der Einstellungenzurück
        /// </summary>
        /// <param name="scrollViewer">Der Scrollviewer</param>
        /// <param name="edgeOffset">Der Rand</param>
        /// <returns></returns>
        private static double CalculateNewMarginBasedOnOffsetFromEdge(System.Windows.Controls.ScrollViewer scrollViewer, double edgeOffset)
        {
            FadeSettings fadeSettings = Settings.GetOrCreateValue(scrollViewer);

            // With thickness 20 and speed 4 the half is 10: offset 0 gives -10, offset 2 gives
            // 2*4-10 = -2, offset 5 gives 10, and larger offsets are capped at 10 by the Min
            // below. A negative margin pushes the inner border's edge past the clipped outer
            // border, so that edge shows content at full opacity; 10 gives the full fade.
            var normalEdgeThickness = fadeSettings.FadedEdgeThickness / 2;
            double calculatedValue;

            // Offsets below 0.001 count as lying exactly at the edge.
            if (System.Math.Abs(edgeOffset) < 0.001)
            {
                calculatedValue = -normalEdgeThickness;
            }
            else
            {
                calculatedValue = edgeOffset * fadeSettings.FadedEdgeFalloffSpeed - normalEdgeThickness;
            }

            return System.Math.Min(normalEdgeThickness, calculatedValue);
        }

        /// <summary>
        /// Order matters: the inner border takes the blur effect built first, the outer border
        /// takes the inner border as its child, and the VisualBrush takes the outer border, so each
        /// step needs the one before it.
        /// </summary>
        public static void OnApplyTemplate(System.Windows.Controls.ScrollViewer scrollViewer)
        {
            BuildInnerFadedBorderEffectForOpacityMask(scrollViewer);
            BuildInnerFadedBorderForOpacityMask(scrollViewer);
            BuildOuterFadedBorderForOpacityMask(scrollViewer);
            SetOpacityMaskOfScrollContainer(scrollViewer);
        }

        /// <summary>
        ///     Erstellt einen Blur-Effect, der verwendet wird, um die Raender weichzuzeichnen
        /// </summary>
        /// <param name="scrollViewer"></param>
        private static void BuildInnerFadedBorderEffectForOpacityMask(ScrollViewer scrollViewer)
        {
            // Performance bias trades blur quality for rendering speed.
            Settings.GetOrCreateValue(scrollViewer).InnerFadedBorderEffect = new BlurEffect
            {
                RenderingBias = RenderingBias.Performance
            };
        }

        /// <summary>
        ///     Erstellt den inneren Rand
        /// </summary>
        private static void BuildInnerFadedBorderForOpacityMask(ScrollViewer scrollViewer)
        {
            var settings = Settings.GetOrCreateValue(scrollViewer);
            // Black is fully opaque in the mask, so content under this border is shown unchanged.
            settings.InnerFadedBorder = new Border
            {
                Background = Brushes.Black,
                HorizontalAlignment = HorizontalAlignment.Stretch,
                VerticalAlignment = VerticalAlignment.Stretch,
                Effect = settings.InnerFadedBorderEffect
            };
        }

        /// <summary>
        ///     Erstellt den äusseren rand
        /// </summary>
        private static void BuildOuterFadedBorderForOpacityMask(ScrollViewer scrollViewer)
        {
            FadeSettings fadeSettings = Settings.GetOrCreateValue(scrollViewer);
            // Built after the inner border so that border can become its child; the background
            // alpha decides how much of the content outside the inner border stays visible.
            var fadedOpacity = (byte)(fadeSettings.FadedEdgeOpacity * 255);
            fadeSettings.OuterFadedBorder = new Border
            {
                Background = new SolidColorBrush(Color.FromArgb(fadedOpacity, 0, 0, 0)),
                ClipToBounds = true,
                Child = fadeSettings.InnerFadedBorder
            };
        }

        /// <summary>
        ///     Wendet die Opacity Maske für den Scrollviewer an
        /// </summary>
        private static void SetOpacityMaskOfScrollContainer(ScrollViewer scrollViewer)
        {
            var settings = Settings.GetOrCreateValue(scrollViewer);
            var opacityMask = new VisualBrush
            {
                Visual = settings.OuterFadedBorder
            };
            // FindName looks the part up in the applied template; if it is absent the borders are
            // still built and sized, but the viewer gets no mask.
            var scrollContainer = scrollViewer.Template.FindName(PartScrollPresenterContainerName, scrollViewer) as UIElement;
            if (scrollContainer == null)
            {
                return;
            }
            scrollContainer.OpacityMask = opacityMask;
        }

        #endregion

        #region Klasse: FadeSettings

        /// <summary>
        ///     Enthält verschiedene Dinge.
        ///     Mit der Instanz wird der Opacity Status eines Scrollviewers verwaltet.
        /// </summary>
        protected class FadeSettings
        {
            /// <summary>
            /// Same defaults as the property metadata, so a viewer whose properties were never set
            /// still computes with them.
            /// </summary>
            public FadeSettings()
            {
                FadedEdgeThickness = 20;
                FadedEdgeFalloffSpeed = 4;
                FadedEdgeOpacity = 0;
            }

            public BlurEffect InnerFadedBorderEffect { get; set; }
            public Border InnerFadedBorder { get; set; }
            public Border OuterFadedBorder { get; set; }
            public double FadedEdgeThickness { get; set; }
            public double FadedEdgeFalloffSpeed { get; set; }
            public double FadedEdgeOpacity { get; set; }
            /// <summary>
            /// Set once the first SizeChanged has built the mask, so later size changes only resize
            /// it.
            /// </summary>
            public bool Initialized { get; set; }
        }

        #endregion
    }
}
