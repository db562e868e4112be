// Stand-in for MahApps.Metro.IconPacks (not served by any registry): an icon control that draws the
// shape of its Kind in its Foreground brush, with the two kinds the application uses. The shapes
// are simple placeholder drawings on a 16x16 grid.
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")]

namespace MahApps.Metro.IconPacks
{
    public enum PackIconFontAwesomeKind
    {
        BarsSolid,
        UnlinkSolid,
    }

    public class PackIconFontAwesome : Control
    {
        private const double IconSize = 16;

        private static readonly Dictionary<PackIconFontAwesomeKind, Geometry> Shapes = new Dictionary<PackIconFontAwesomeKind, Geometry>
        {
            [PackIconFontAwesomeKind.BarsSolid] = Geometry.Parse("M1,2 H15 V4 H1 Z M1,7 H15 V9 H1 Z M1,12 H15 V14 H1 Z"),
            [PackIconFontAwesomeKind.UnlinkSolid] = Geometry.Parse("M1,5 H6 V7 H3 V9 H6 V11 H1 Z M10,5 H15 V11 H10 V9 H13 V7 H10 Z M7,1 H9 V4 H7 Z M7,12 H9 V15 H7 Z"),
        };

        public static readonly DependencyProperty KindProperty = DependencyProperty.Register(
            nameof(Kind), typeof(PackIconFontAwesomeKind), typeof(PackIconFontAwesome),
            new FrameworkPropertyMetadata(default(PackIconFontAwesomeKind), FrameworkPropertyMetadataOptions.AffectsRender));

        static PackIconFontAwesome()
        {
            ForegroundProperty.OverrideMetadata(typeof(PackIconFontAwesome),
                new FrameworkPropertyMetadata(SystemColors.ControlTextBrush, FrameworkPropertyMetadataOptions.AffectsRender | FrameworkPropertyMetadataOptions.Inherits));
        }

        public PackIconFontAwesomeKind Kind
        {
            get => (PackIconFontAwesomeKind)GetValue(KindProperty);
            set => SetValue(KindProperty, value);
        }

        /// <summary>
        /// The icon always measures 16x16, whatever the constraint or its Width and Height. MahApps
        /// icons, by contrast, stretch their glyph to the size they are given.
        /// </summary>
        protected override Size MeasureOverride(Size constraint) => new Size(IconSize, IconSize);

        protected override void OnRender(DrawingContext drawingContext) =>
            drawingContext.DrawGeometry(Foreground, null, Shapes[Kind]);
    }
}
