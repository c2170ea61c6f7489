/*
 * Lets a user pick a color by R, G and B values, by HSL values, by hex text, or by pressing on a
 * hue/saturation area and a lightness bar, and exposes the result as the two-way bindable RgbColor
 * dependency property with a bubbling RgbColorChanged routed event. RGB bytes and HSL integers are
 * kept side by side; changing one side recomputes the other through ToHsl or FromHsl, and the hex
 * text is rewritten whenever the channels change. The HSL path writes the channel fields before
 * assigning RgbColor, so the R/G/B setters see no change and the chosen HSL is not replaced by a
 * rounded round trip. Both bitmaps are redrawn through a dispatcher-deferred, flag-coalesced call,
 * and the lightness thumb follows _lightness except while it is being dragged.
 */
using System;
using System.Media;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace WpfMelriraControl
{
    public partial class ColorSelectControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Hue runs over 0..359 and is also the area bitmap's width, one column per degree.
        /// </summary>
        public const int HueCircumference = 360;
        /// <summary>
        /// Counts the 256 levels of one 8-bit channel; it sets the height of both bitmaps, one row
        /// per saturation or lightness level.
        /// </summary>
        public const int BitsPerPixel = 256;
        /// <summary>
        /// 255, the top channel value; every scaling between pixel positions, 0..1 doubles and
        /// bytes uses it.
        /// </summary>
        private const int _BitsPerPixel_1 = BitsPerPixel - 1;

        /// <summary>
        /// Executing this command re-parses the text box; OnUpdateFromTextualRepresentationCommand
        /// is its handler.
        /// </summary>
        public static readonly RoutedCommand UpdateFromTextualRepresentationCommand
            = new RoutedCommand();

        /// <summary>
        /// Two-way by default, so a binding on RgbColor receives picks made inside the control. The
        /// default is an all-zero Color.
        /// </summary>
        public static readonly DependencyProperty RgbColorProperty
            = DependencyProperty.Register("RgbColor",
                                          typeof(Color),
                                          typeof(ColorSelectControl),
                                          new FrameworkPropertyMetadata(
                                              new Color(),
                                              FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                              OnRgbColorChanged));

        public Color RgbColor
        {
            get { return (Color)GetValue(RgbColorProperty); }
            set { SetValue(RgbColorProperty, value); }
        }

        /// <summary>
        /// Bubbling, so ancestors can listen without a reference to the control.
        /// </summary>
        public static readonly RoutedEvent RgbColorChangedEvent
            = EventManager.RegisterRoutedEvent(
                "RgbColorChanged",
                RoutingStrategy.Bubble,
                typeof(RoutedPropertyChangedEventHandler<Color>),
                typeof(ColorSelectControl));

        /// <summary>
        /// Called only when the stored value actually changes. Color is a struct, so forcing A =
        /// 255 on newColor affects the event args and the copied channels, not the value stored in
        /// the property.
        /// </summary>
        private static void OnRgbColorChanged(
            DependencyObject obj,
            DependencyPropertyChangedEventArgs args)
        {
            var view = (ColorSelectControl)obj;
            var newColor = (Color)args.NewValue;
            newColor.A = _BitsPerPixel_1;

            // Each setter returns early when its byte is unchanged; otherwise it writes RgbColor
            // back with a value equal to the current one, so no second callback occurs. Because R
            // is assigned first, UpdateHsl runs with the new red and the old green and blue, and
            // only after B do HSL, text and bitmaps reflect the whole new color.
            view.R = newColor.R;
            view.G = newColor.G;
            view.B = newColor.B;

            // The old value is reported as stored, the new one with alpha forced opaque.
            var e = new RoutedPropertyChangedEventArgs<Color>(
                (Color)args.OldValue, newColor, RgbColorChangedEvent);

            view.OnRgbColorChanged(e);
        }

        public event RoutedPropertyChangedEventHandler<Color> RgbColorChanged
        {
            add { AddHandler(RgbColorChangedEvent, value); }
            remove { RemoveHandler(RgbColorChangedEvent, value); }
        }

        protected virtual void OnRgbColorChanged(RoutedPropertyChangedEventArgs<Color> args)
        {
            RaiseEvent(args);
        }

        /// <summary>
        /// Changing a channel pushes a new RgbColor, regenerates the hex text and recomputes HSL,
        /// which in turn queues a bitmap redraw and moves the thumb.
        /// </summary>
        public byte R
        {
            get
            {
                return _r;
            }

            set
            {
                if (_r == value) return;
                _r = value;
                NotifyPropertyChanged("R");

                var newColor = RgbColor;
                newColor.R = _r;
                RgbColor = newColor;

                UpdateTextualRepresentation();
                UpdateHsl();
            }
        }

        public byte G
        {
            get
            {
                return _g;
            }

            set
            {
                if (_g == value) return;
                _g = value;
                NotifyPropertyChanged("G");

                var newColor = RgbColor;
                newColor.G = _g;
                RgbColor = newColor;

                UpdateTextualRepresentation();
                UpdateHsl();
            }
        }

        public byte B
        {
            get
            {
                return _b;
            }

            set
            {
                if (_b == value) return;
                _b = value;
                NotifyPropertyChanged("B");

                var newColor = RgbColor;
                newColor.B = _b;
                RgbColor = newColor;

                UpdateTextualRepresentation();
                UpdateHsl();
            }
        }

        private WriteableBitmap _selectBarBmp;
        private WriteableBitmap _selectAreaBmp;
        /// <summary>
        /// Set when a redraw is queued and cleared by the first queued callback that runs, so
        /// several queued redraws collapse into one.
        /// </summary>
        private bool _shouldUpdateBmp;
        private byte _r;
        private byte _g;
        private byte _b;
        /// <summary>
        /// Hue is 0..359 degrees; saturation and lightness are 0..255, scaled from 0..1.
        /// </summary>
        private int _hue;
        private int _saturation;
        private int _lightness;

        /// <summary>
        /// Changing hue, saturation or lightness recomputes RGB and redraws both bitmaps; only
        /// Lightness also moves the thumb, because the thumb's position depends on lightness alone.
        /// </summary>
        public int Hue
        {
            get
            {
                return _hue;
            }

            set
            {
                if (_hue == value) return;
                _hue = value;
                NotifyPropertyChanged("Hue");
                UpdateRgb();
                UpdateBmp();
            }
        }

        public int Saturation
        {
            get
            {
                return _saturation;
            }

            set
            {
                if (_saturation == value) return;
                _saturation = value;
                NotifyPropertyChanged("Saturation");
                UpdateRgb();
                UpdateBmp();
            }
        }

        public int Lightness
        {
            get
            {
                return _lightness;
            }

            set
            {
                if (_lightness == value) return;
                _lightness = value;
                NotifyPropertyChanged("Lightness");
                UpdateRgb();
                UpdateBmp();
                UpdateThumbSelectBarFromLightness();
            }
        }

        public ColorSelectControl()
        {
            InitializeComponent();
            // The area bitmap has one column per hue degree and one row per saturation level; the
            // bar is one pixel wide with a row per lightness level. Neither is painted here; they
            // fill in on the first redraw queued by UpdateBmp.
            _selectAreaBmp = new WriteableBitmap(HueCircumference, BitsPerPixel, 96.0, 96.0, PixelFormats.Bgr32, null);
            _selectBarBmp = new WriteableBitmap(1, BitsPerPixel, 96.0, 96.0, PixelFormats.Bgr32, null);
            selectArea.Source = _selectAreaBmp;
            selectBar.Source = _selectBarBmp;
            // Bindings inside basePanel resolve against this control's properties.
            basePanel.DataContext = this;
        }

        /// <summary>
        /// Writes the HSL fields directly, skipping the Hue/Saturation/Lightness setters and their
        /// UpdateRgb; going through them would feed the rounded HSL back into RGB and change the
        /// channels just set.
        /// </summary>
        private void UpdateHsl()
        {
            ToHsl(_r, _g, _b, out _hue, out _saturation, out _lightness);
            NotifyPropertyChanged("Hue");
            NotifyPropertyChanged("Saturation");
            NotifyPropertyChanged("Lightness");
            UpdateBmp();
            UpdateThumbSelectBarFromLightness();
        }

        /// <summary>
        /// Writes the RGB fields before assigning RgbColor, so OnRgbColorChanged finds R, G and B
        /// already equal and does not recompute HSL. That matters because the round trip is lossy:
        /// ToHsl(255, 128, 0) yields (30, 255, 127), and FromHsl of that gives about (254, 127, 0).
        /// </summary>
        private void UpdateRgb()
        {
            var newColor = FromHsl(_hue, _saturation, _lightness);
            _r = newColor.R;
            _g = newColor.G;
            _b = newColor.B;
            NotifyPropertyChanged("R");
            NotifyPropertyChanged("G");
            NotifyPropertyChanged("B");
            RgbColor = newColor;
            UpdateTextualRepresentation();
        }

        /// <summary>
        /// The bitmaps are drawn from the fields, so drawing is deferred and coalesced: setting Hue
        /// and then Saturation queues two callbacks; the first redraws with both new values and
        /// clears the flag, and the second finds it false and does nothing.
        /// </summary>
        private void UpdateBmp()
        {
            Dispatcher.BeginInvoke((Action)(() =>
            {
                if (_shouldUpdateBmp)
                {
                    _shouldUpdateBmp = false;
                    UpdateSelectArea();
                    UpdateSelectBar();
                }
            }));
            // The queued callback runs later on the dispatcher, so setting the flag after queuing
            // still comes before the callback checks it.
            _shouldUpdateBmp = true;
        }

        private void UpdateTextualRepresentation()
        {
            // Uppercase two-digit hex per channel, e.g. (255, 128, 0) becomes "#FF8000"; alpha is
            // left out.
            var textualRepresentation =
                "#"
                + _r.ToString("X2")
                + _g.ToString("X2")
                + _b.ToString("X2");
            textBoxTextualRepresentation.Text = textualRepresentation;
        }

        private void UpdateFromTextualRepresentation()
        {
            string textualRepresentation = textBoxTextualRepresentation.Text;

            // Compared case-insensitively; the beep is the only feedback, and the color stays as
            // it was.
            if (textualRepresentation.ToLower() == "transparent")
            {
                SystemSounds.Beep.Play();
                return;
            }
            
            // Either caught parse failure leaves the color unchanged and only beeps.
            try
            {
                // When the parsed color differs from the current one, OnRgbColorChanged pushes its
                // channels through the R, G and B setters, which rewrite the text in #RRGGBB form;
                // an equal color leaves the typed text as it is.
                RgbColor = (Color)ColorConverter.ConvertFromString(textualRepresentation);
            }
            catch (NullReferenceException)
            {
                SystemSounds.Beep.Play();
            }
            catch (FormatException)
            {
                SystemSounds.Beep.Play();
            }
        }

        private void UpdateHsFromMouseCursor(MouseEventArgs evt)
        {
            // Moves without the left button held are ignored, so hovering does not change the
            // color.
            if (evt.LeftButton == MouseButtonState.Released)
            {
                return;
            }

            var w = selectArea.ActualWidth;
            var h = selectArea.ActualHeight;
            var pos = evt.GetPosition(selectArea);

            // Scales X across the displayed width to 0..360, e.g. X = 90 on a 180-wide area gives
            // hue 180; the right edge gives 360, which is clamped to 359.
            int h2 = (int)(pos.X * HueCircumference / w);
            if (HueCircumference <= h2)
            {
                h2 = HueCircumference - 1;
            }

            // Y grows downward, so it is inverted onto the displayed height: Y = 0 gives 255 and
            // Y = h gives 0. No lower clamp is applied here. FromHsl clamps negative saturation
            // when drawing.
            int s2 = (int)((h - pos.Y) * _BitsPerPixel_1 / h);
            if (BitsPerPixel <= s2)
            {
                s2 = _BitsPerPixel_1;
            }

            // Two separate setters, so UpdateRgb runs twice, first producing an intermediate color
            // with the new hue and the old saturation.
            Hue = h2;
            Saturation = s2;

            // Marking the event handled stops it from bubbling further.
            evt.Handled = true;
        }

        private void UpdateLightnessFromMouseCursor(MouseEventArgs evt)
        {
            if (evt.LeftButton == MouseButtonState.Released)
            {
                return;
            }

            var h = selectBar.ActualHeight;
            var pos = evt.GetPosition(selectBar);

            // Mouse capture on the bar lets Y leave the bar, so both ends are clamped to 0..255.
            // Like the thumb, the displayed height maps the bottom to 0 and the top to 255.
            int l2 = (int)((h - pos.Y) * _BitsPerPixel_1 / h);
            if (l2 < 0)
            {
                l2 = 0;
            }

            if (BitsPerPixel <= l2)
            {
                l2 = _BitsPerPixel_1;
            }

            Lightness = l2;

            evt.Handled = true;
        }

        /// <summary>
        /// Skipped while dragging, so the thumb stays where the drag put it instead of snapping to
        /// the position of the truncated lightness value.
        /// </summary>
        void UpdateThumbSelectBarFromLightness()
        {
            if (thumbSelectBar.IsDragging)
            {
                return;
            }

            double halfThumbHeight = thumbSelectBar.ActualHeight / 2.0;
            double barHeight = selectBar.ActualHeight;
            // Offsets by half the thumb so its center sits at the lightness level: lightness 255
            // on a 200-high bar with a 10-high thumb gives Bottom = 195.
            double bottom = (_lightness * barHeight / _BitsPerPixel_1) - halfThumbHeight;
            Canvas.SetBottom(thumbSelectBar, bottom);
        }

        void UpdateThumbSelectBarFromDragDelta(DragDeltaEventArgs evt)
        {
            double barHeight = selectBar.ActualHeight;
            double halfThumbHeight = thumbSelectBar.ActualHeight / 2.0;
            double bottom = Canvas.GetBottom(thumbSelectBar);

            // VerticalChange is positive downward while Canvas.Bottom grows upward, hence the
            // subtraction.
            bottom -= evt.VerticalChange;
            // Clamps the thumb center to the bar, from the bar's bottom edge (-half) to its top
            // edge (barHeight - half).
            if (bottom < -halfThumbHeight)
            {
                bottom = -halfThumbHeight;
            }

            if (barHeight - halfThumbHeight < bottom)
            {
                bottom = barHeight - halfThumbHeight;
            }

            Canvas.SetBottom(thumbSelectBar, bottom);

            // Inverse of UpdateThumbSelectBarFromLightness: the center at the top gives 255 and at
            // the bottom gives 0. The thumb update in the Lightness setter returns early because
            // the thumb is dragging.
            Lightness = (int)((bottom + halfThumbHeight) * _BitsPerPixel_1 / barHeight);

            evt.Handled = true;
        }

        /// <summary>
        /// Paints the area for the current lightness only, so it is redrawn whenever lightness
        /// changes; column i is hue i, and row j counted from the bottom is saturation j.
        /// </summary>
        private unsafe void UpdateSelectArea()
        {
            // Writes to the back buffer must happen between Lock and Unlock; AddDirtyRect tells
            // WPF which region to present.
            _selectAreaBmp.Lock();

            var w = HueCircumference;
            var h = BitsPerPixel;
            Int32Rect dirtyRect = new Int32Rect(0, 0, w, h);
            var l = _lightness;

            // The stride is in bytes and may include padding, so it is converted to Pixel units
            // for the pointer steps.
            int stride = _selectAreaBmp.BackBufferStride / sizeof(Pixel);
            // Starts at the last row, the bottom of the image, and steps up one row per saturation
            // level, so saturation 0 is drawn at the bottom, matching the mouse mapping.
            Pixel* pixelptr = (Pixel*)_selectAreaBmp.BackBuffer + stride * _BitsPerPixel_1;

            for (int j = 0; j < h; ++j)
            {
                for (int i = 0; i < w; ++i)
                {
                    var color = FromHsl(i, j, l);
                    pixelptr[i].A = _BitsPerPixel_1;
                    pixelptr[i].R = color.R;
                    pixelptr[i].G = color.G;
                    pixelptr[i].B = color.B;
                }
                pixelptr -= stride;
            }

            _selectAreaBmp.AddDirtyRect(dirtyRect);
            _selectAreaBmp.Unlock();
        }

        /// <summary>
        /// Paints the lightness gradient for the current hue and saturation, with lightness 0 in
        /// the bottom row and 255 in the top row.
        /// </summary>
        private unsafe void UpdateSelectBar()
        {
            _selectBarBmp.Lock();

            var w = 1;
            var h = _selectBarBmp.PixelHeight;
            Int32Rect dirtyRect = new Int32Rect(0, 0, w, h);
            var hue = _hue;
            var saturation = _saturation;

            int stride = _selectBarBmp.BackBufferStride / sizeof(Pixel);
            // Same bottom-up walk as the area; the 256 rows match PixelHeight because the
            // constructor created the bar with BitsPerPixel rows.
            Pixel* pixelptr = (Pixel*)_selectBarBmp.BackBuffer + stride * _BitsPerPixel_1;

            for (int i = 0; i < BitsPerPixel; ++i)
            {
                var color = FromHsl(hue, saturation, i);
                pixelptr[0].A = _BitsPerPixel_1;
                pixelptr[0].R = color.R;
                pixelptr[0].G = color.G;
                pixelptr[0].B = color.B;
                pixelptr -= stride;
            }

            _selectBarBmp.AddDirtyRect(dirtyRect);
            _selectBarBmp.Unlock();
        }

        /// <summary>
        /// Computes HSL lightness and saturation from the channel extremes, then scales all three
        /// to the control's integer ranges by truncation. For (255, 128, 0): max 1, min 0, c 1, l
        /// 0.5 and s 1, giving saturation 255 and lightness 127.
        /// </summary>
        public void ToHsl(byte r, byte g, byte b, out int hue, out int saturation, out int lightness)
        {
            double max = Math.Max(Math.Max(r, g), b) / (double)_BitsPerPixel_1;
            double min = Math.Min(Math.Min(r, g), b) / (double)_BitsPerPixel_1;
            double c = max - min;
            int hh = 2 * r - g - b;
            // Hue comes from the atan2 of the chroma-plane projection, not from the piecewise
            // max-channel formula. For example, pure red (255, 0, 0) gives atan2(0, 510) = 0°.
            // For gray (c = 0), hue is reported as 0.
            double h = (c == 0)
                ? 0.0
                : Math.Atan2(Math.Sqrt(3) * (g - b), hh) * 360.0 / (2.0 * Math.PI);
            double l = (max + min) / 2.0;
            // The gray guard also prevents a division by zero, since 1 - |2l - 1| is zero only at
            // l = 0 or 1, where max equals min.
            double s = ((c == 0) ? 0.0 : (c / (1.0 - Math.Abs(2 * l - 1))));

            // Truncates toward zero, and atan2 spans -180..180, so negatives are wrapped: -30.5
            // becomes -30 and then 330. For (255, 128, 0): hh = 382 and g - b = 128, so
            // atan2(221.7, 382) ≈ 30.1 and hue is 30.
            hue = (int)h;
            if (hue < 0)
            {
                hue += HueCircumference;
            }
            
            saturation = (int)(s * _BitsPerPixel_1);
            lightness = (int)(l *  _BitsPerPixel_1);
        }

        /// <summary>
        /// Normalizes out-of-range input instead of rejecting it: hue wraps into 0..359 (e.g. -30
        /// becomes 330 and 725 becomes 5), and saturation and lightness are clamped to 0..255.
        /// Alpha is set to 255.
        /// </summary>
        public Color FromHsl(int hue, int saturation, int lightness)
        {
            for (; hue < 0; hue += HueCircumference) ;
            for (; HueCircumference <= hue; hue -= HueCircumference) ;
            if (saturation < 0) saturation = 0;
            if (BitsPerPixel <= saturation) saturation = _BitsPerPixel_1;
            if (lightness < 0) lightness = 0;
            if (BitsPerPixel <= lightness) lightness = _BitsPerPixel_1;

            Color color = new Color();
            color.A = _BitsPerPixel_1;

            double s = saturation / (double)_BitsPerPixel_1;
            double l = lightness / (double)_BitsPerPixel_1;
            // Chroma c, the middle component x and the offset m follow the usual HSL-to-RGB sector
            // method; pc, px and pz are the largest, middle and smallest channels.
            double c = (1.0 - Math.Abs(2 * l - 1)) * s;
            double h = hue * 6 / (double)HueCircumference;
            double x = c * (1.0 - Math.Abs(h % 2.0 - 1));
            
            double m = l - c / 2.0;

            byte pc = (byte)((c + m)* _BitsPerPixel_1);
            byte px = (byte)((x + m)* _BitsPerPixel_1);
            byte pz = (byte)((m)* _BitsPerPixel_1);

            // The 60-degree sector decides which channel gets which value: hue 200 gives h = 3.33,
            // sector 3, so blue is largest, green middle and red smallest.
            int h_ = (int)h;
            switch (h_)
            {
                case 0:
                    color.R = pc;
                    color.G = px;
                    color.B = pz;
                    break;
                case 1:
                    color.R = px;
                    color.G = pc;
                    color.B = pz;
                    break;
                case 2:
                    color.R = pz;
                    color.G = pc;
                    color.B = px;
                    break;
                case 3:
                    color.R = pz;
                    color.G = px;
                    color.B = pc;
                    break;
                case 4:
                    color.R = px;
                    color.G = pz;
                    color.B = pc;
                    break;
                case 5:
                    color.R = pc;
                    color.G = pz;
                    color.B = px;
                    break;
                default:
                    throw new ArgumentException("Hue value is illegal.");
            }

            return color;
        }

        /// <summary>
        /// The bar and thumb have zero ActualHeight before layout, so the thumb is placed once the
        /// control has loaded.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            UpdateThumbSelectBarFromLightness();
        }

        private void OnUpdateFromTextualRepresentationCommand(object sender, ExecutedRoutedEventArgs e)
        {
            UpdateFromTextualRepresentation();
        }

        private void OnUpdateFromTextualRepresentationButtonClick(object sender, RoutedEventArgs e)
        {
            UpdateFromTextualRepresentation();
        }

        private void OnTextBoxTextualRepresentationGotFocus(object sender, RoutedEventArgs e)
        {
            // Deferred to the dispatcher, so the selection is made after the current focus event
            // has finished.
            Dispatcher.BeginInvoke((Action)(() =>
            {
                textBoxTextualRepresentation.SelectAll();
            }));
        }

        private void OnMouseMoveInSelectArea(object sender, MouseEventArgs evt)
        {
            UpdateHsFromMouseCursor(evt);
        }

        private void OnMouseDownInSelectArea(object sender, MouseButtonEventArgs evt)
        {
            UpdateHsFromMouseCursor(evt);
        }

        private void OnMouseMoveInSelectBar(object sender, MouseEventArgs evt)
        {
            UpdateLightnessFromMouseCursor(evt);
        }

        private void OnMouseDownInSelectBar(object sender, MouseButtonEventArgs evt)
        {
            // Capture keeps move events arriving while the button is held outside the bar; the
            // mouse-up handler releases it.
            selectBar.CaptureMouse();
            UpdateLightnessFromMouseCursor(evt);
        }

        private void OnMouseUpInSelectBar(object sender, MouseButtonEventArgs evt)
        {
            selectBar.ReleaseMouseCapture();
        }

        void OnSelectBarThumbDragDelta(object sender, DragDeltaEventArgs evt)
        {
            UpdateThumbSelectBarFromDragDelta(evt);
        }

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Raises PropertyChanged for the bindings that resolve through basePanel's DataContext.
        /// </summary>
        protected virtual void NotifyPropertyChanged(string property)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(property));
            }
        }

    }
}
