/*
 * A numeric up/down control that holds a long Value between ValueMin and ValueMax and lets the
 * user edit it through a text box, two repeat buttons and a slider created in code. Each
 * dependency property has a change callback that copies its new value into the inner slider or
 * text box, and the ValueMax and ValueMin callbacks also pull Value back into range. The text box
 * Text and the slider Value are both bound to Value with this control as source, so every edit
 * goes through Value. Value's callback then raises the bubbling ValueChanged routed event. Key,
 * paste and focus handlers filter what the user can type, step the value, and keep it within the
 * limits.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;

namespace WpfMelriraControl
{
    public partial class NumericText : UserControl
    {
        // 最大値依存プロパティ
        public static readonly DependencyProperty ValueMaxProperty =
            DependencyProperty.Register("ValueMax", typeof(long), typeof(NumericText),
            new FrameworkPropertyMetadata(long.MaxValue, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                new PropertyChangedCallback(OnValueMaxChanged)));

        // 最小値依存プロパティ
        public static readonly DependencyProperty ValueMinProperty =
            DependencyProperty.Register("ValueMin", typeof(long), typeof(NumericText),
            new FrameworkPropertyMetadata((long)0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                new PropertyChangedCallback(OnValueMinChanged)));

        // 値依存プロパティ
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(long), typeof(NumericText),
            new FrameworkPropertyMetadata((long)0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                new PropertyChangedCallback(OnValueChanged)));

        // 小変化依存プロパティ
        public static readonly DependencyProperty SmallChangeProperty =
            DependencyProperty.Register("SmallChange", typeof(long), typeof(NumericText),
            new FrameworkPropertyMetadata((long)1, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                new PropertyChangedCallback(OnSmallChangePropertyChanged)));

        // 大変化依存プロパティ
        public static readonly DependencyProperty LargeChangeProperty =
            DependencyProperty.Register("LargeChange", typeof(long), typeof(NumericText),
            new FrameworkPropertyMetadata((long)1, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                new PropertyChangedCallback(OnLargeChangePropertyChanged)));

        // テキストボックス幅依存プロパティ
        public static readonly DependencyProperty TextBoxWidthProperty =
            DependencyProperty.Register("TextBoxWidth", typeof(double), typeof(NumericText),
            new FrameworkPropertyMetadata(double.NaN, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                new PropertyChangedCallback(OnTextBoxWidthChanged)));

        // スライダー表示可否依存プロパティ
        public static readonly DependencyProperty SliderVisibilityProperty =
            DependencyProperty.Register("SliderVisibility", typeof(Visibility), typeof(NumericText),
            new FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                new PropertyChangedCallback(OnSliderVisibilityChanged)));

        /// <summary>
        /// Bubbling routed event that carries the old and new Value as longs. It is raised from the
        /// Value change callback, so it fires for any change of Value, whether it comes from code,
        /// the text box, the slider or the buttons.
        /// </summary>
        public static readonly RoutedEvent ValueChangedEvent =
            EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble,
            typeof(RoutedPropertyChangedEventHandler<long>), typeof(NumericText));

        // 内部部品
        Slider slider;

        #region プロパティ

        /// <summary>
        /// Setting this below the current Value also lowers Value to it, through OnValueMaxChanged.
        /// </summary>
        public long ValueMax
        {
            get { return (long)GetValue(ValueMaxProperty); }
            set { SetValue(ValueMaxProperty, value); }
        }

        public long ValueMin
        {
            get { return (long)GetValue(ValueMinProperty); }
            set { SetValue(ValueMinProperty, value); }
        }

        public long Value
        {
            get { return (long)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        public long SmallChange
        {
            get { return (long)GetValue(SmallChangeProperty); }
            set { SetValue(SmallChangeProperty, value); }
        }

        public long LargeChange
        {
            get { return (long)GetValue(LargeChangeProperty); }
            set { SetValue(LargeChangeProperty, value); }
        }

        public double TextBoxWidth
        {
            get { return (double)GetValue(TextBoxWidthProperty); }
            set { SetValue(TextBoxWidthProperty, value); }
        }

        public Visibility SliderVisibility
        {
            get { return (Visibility)GetValue(SliderVisibilityProperty); }
            set { SetValue(SliderVisibilityProperty, value); }
        }
        #endregion // プロパティ

        public NumericText()
        {
            InitializeComponent();

            // 内部部品
            slider = new Slider();
            // The slider's own default range is 0..10; it starts from ValueMax instead, since the
            // callback below runs only when ValueMax changes.
            slider.Maximum = ValueMax;

            // バインディングを行う
            var validationRule = new NumericTextValidationRule(this);
            // With this set, the rule also runs when the binding pushes Value into the text box,
            // and not only when the user's text is written back.
            validationRule.ValidatesOnTargetUpdated = true;

            // TextBoxのValueプロパティ
            Binding bndTextBoxValue = new Binding("Value");
            bndTextBoxValue.Source = this;
            bndTextBoxValue.ValidationRules.Add(validationRule);
            // Each keystroke that changes the text writes back to Value at once, instead of
            // waiting for the text box to lose focus.
            bndTextBoxValue.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
            textBox.SetBinding(TextBox.TextProperty, bndTextBoxValue);

            // Sliderのプロパティ
            Binding bndSliderValue = new Binding("Value");
            bndSliderValue.Source = this;
            // RangeBase.Value binds two way by default, so moving the slider also writes back to
            // Value.
            slider.SetBinding(RangeBase.ValueProperty, bndSliderValue);

            // Pasted text is handled by TextBoxPastingEventHandler, which cancels the normal paste
            // and sets Value itself.
            DataObject.AddPastingHandler(textBox, TextBoxPastingEventHandler);
        }

        #region プロパティ変更時のイベントハンドラ
        /// <summary>
        /// The slider's Maximum is updated before Value is clamped. Example: Value 50 and a new
        /// ValueMax of 30 set Value to 30, which in turn raises ValueChanged.
        /// </summary>
        private static void OnValueMaxChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            NumericText numeric = (NumericText)obj;
            long newMax = (long)args.NewValue;
            numeric.slider.Maximum = newMax;
            if (newMax < numeric.Value)
            {
                numeric.Value = newMax;
            }
        }

        /// <summary>
        /// Mirrors OnValueMaxChanged for the lower bound. Example: Value -5 and a new ValueMin of 0
        /// set Value to 0.
        /// </summary>
        private static void OnValueMinChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            NumericText numeric = (NumericText)obj;
            long newMin = (long)args.NewValue;
            numeric.slider.Minimum = newMin;
            if (numeric.Value < newMin)
            {
                numeric.Value = newMin;
            }
        }

        /// <summary>
        /// SmallChange is passed only to the slider. The repeat buttons and the Up and Down keys in
        /// this control step by one.
        /// </summary>
        private static void OnSmallChangePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            NumericText numeric = (NumericText)obj;
            numeric.slider.SmallChange = (long)args.NewValue;
        }

        /// <summary>
        /// LargeChange is passed to the slider and is also read directly by the PageUp and PageDown
        /// branch of OnTextBoxPreviewKeyDown.
        /// </summary>
        private static void OnLargeChangePropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            NumericText numeric = (NumericText)obj;
            numeric.slider.LargeChange = (long)args.NewValue;
        }

        /// <summary>
        /// The default of NaN leaves the text box width automatic.
        /// </summary>
        private static void OnTextBoxWidthChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            NumericText numeric = (NumericText)obj;
            numeric.textBox.Width = (double)args.NewValue;
        }

        private static void OnSliderVisibilityChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            NumericText numeric = (NumericText)obj;
            numeric.slider.Visibility = (Visibility)args.NewValue;
        }

        /// <summary>
        /// Static property callback that builds routed event arguments from the old and new values
        /// and hands them to the overridable instance method.
        /// </summary>
        private static void OnValueChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            NumericText numeric = (NumericText)obj;
            RoutedPropertyChangedEventArgs<long> e = new RoutedPropertyChangedEventArgs<long>((long)args.OldValue, (long)args.NewValue, ValueChangedEvent);
            numeric.OnValueChanged(e);
        }
        #endregion // プロパティ変更時のイベントハンドラ

        #region イベント

        public event RoutedPropertyChangedEventHandler<long> ValueChanged
        {
            add { AddHandler(ValueChangedEvent, value); }
            remove { RemoveHandler(ValueChangedEvent, value); }
        }

        /// <summary>
        /// An override must call this base method, or ValueChanged is not raised.
        /// </summary>
        protected virtual void OnValueChanged(RoutedPropertyChangedEventArgs<long> args)
        {
            RaiseEvent(args);
        }

        #endregion // イベント

        #region イベントハンドラ
        /// <summary>
        /// Steps up by one only while Value is below ValueMax, so the button stops at the limit.
        /// </summary>
        private void OnRepeatButtonIncrementClick(object sender, RoutedEventArgs e)
        {
            if (Value < ValueMax)
            {
                ++Value;
            }
        }

        /// <summary>
        /// Steps down by one only while Value is above ValueMin.
        /// </summary>
        private void OnRepeatButtonDecrementClick(object sender, RoutedEventArgs e)
        {
            if (ValueMin < Value)
            {
                --Value;
            }
        }

        /// <summary>
        /// The two buttons together take the text box height, minus one unit each. Example: an
        /// ActualHeight of 24 gives each button a height of 11.
        /// </summary>
        private void OnTextBoxSizeChanged(object sender, SizeChangedEventArgs e)
        {
            // ボタンの高さをテキストボックスの半分にして縦に並べる
            double height = (textBox.ActualHeight / 2) - 1;
            buttonIncrement.Height = height;
            buttonDecrement.Height = height;
        }

        /// <summary>
        /// テキストボックスの貼り付けイベントハンドラ
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="evt"></param>
        private void TextBoxPastingEventHandler(object sender, DataObjectPastingEventArgs evt)
        {
            // The paste is always cancelled, so raw clipboard text never enters the text box. An
            // accepted number reaches the text box only through Value and its binding.
            evt.CancelCommand();

            // The result is null when the clipboard has no text. TryParse then fails and the code
            // beeps.
            string str = evt.DataObject.GetData(typeof(string)) as string;
            long val = 0;
            if (long.TryParse(str, out val))
            {
                // A number outside ValueMin..ValueMax only beeps and leaves Value as it is.
                if (val < ValueMin || ValueMax < val)
                {
                    System.Media.SystemSounds.Beep.Play();
                }
                else
                {
                    Value = val;
                }
            }
            else
            {
                System.Media.SystemSounds.Beep.Play();
            }
        }

        /// <summary>
        /// テキストボックスのプレビューキーダウンイベントハンドラ
        /// 上下矢印キー、PageUp、PageDownキーはプレビューで処理してしまう
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="evt"></param>
        private void OnTextBoxPreviewKeyDown(object sender, KeyEventArgs evt)
        {
            // Only Up, Down, PageUp and PageDown are handled here. Any other key is left unhandled
            // so later key handling still sees it.
            switch (evt.Key)
            {
                case Key.Up:
                case Key.Down:
                case Key.PageUp:
                case Key.PageDown:
                    break;

                default:
                    evt.Handled = false;
                    return;
            }

            // 現在の値
            long val = 0;
            // Stepping starts from the current text, not from Value. Text that does not parse
            // gives 0.
            long.TryParse(textBox.Text, out val);

            // 状態を変える
            switch (evt.Key)
            {
                // インクリメント
                case Key.Up:
                    ++val;
                    break;

                // デクリメント
                case Key.Down:
                    --val;
                    break;

                // 大変化 +
                case Key.PageUp:
                    val += LargeChange;
                    break;

                // 大変化 -
                case Key.PageDown:
                    val -= LargeChange;
                    break;

                default:
                    break;
            }

            // 値の範囲内に収める
            if (ValueMax < val)
            {
                val = ValueMax;
            }
            if (val < ValueMin)
            {
                val = ValueMin;
            }

            // 値を更新する
            Value = val;

            // 上下矢印キーのデフォルト処理を止める
            evt.Handled = true;
        }

        /// <summary>
        /// テキストボックスのキーアップ、ダウンイベントハンドラ
        /// 数字以外の文字は入力できなくする
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="evt"></param>
        private void OnTextBoxKeyUpDown(object sender, KeyEventArgs evt)
        {
            // Handles both key down and key up. Setting Handled to true blocks the key, and false
            // lets the text box process it.
            Key k = evt.Key;

            // 選択位置
            int selectionStart = textBox.SelectionStart;
            // 選択文字数
            int selectionLength = textBox.SelectionLength;
            // 文字数
            int count = textBox.Text.Length;

            if (k == Key.Back || k == Key.Delete)
            {
                // 全て選択されている、あるいは全て選択されているとみなせるなら 0 にする
                if (selectionLength == count || (Value < 0 && selectionStart == 1 && selectionLength == count - 1))
                {
                    textBox.Text = "0";
                    evt.Handled = true;
                    return;
                }
                evt.Handled = false;
                return;
            }

            // 符号反転処理
            if (evt.IsUp)
            {
                // The minus key acts only on key up and toggles a leading '-' on the text. This
                // happens only when Value is nonzero and ValueMin allows negatives. In any other
                // case the minus key falls through to the final block.
                if (k == Key.OemMinus || k == Key.Subtract)
                {
                    if (Value != 0 && ValueMin < 0)
                    {
                        string str = textBox.Text;
                        if (str != null && 0 < str.Length)
                        {
                            textBox.Text = (str[0] == '-') ? str.Substring(1) : "-" + str;
                        }
                        evt.Handled = true;
                        return;
                    }
                }
            }

            // 値が 0 で 0 が入力されたら 0 にする
            if (k == Key.D0 || k == Key.NumPad0)
            {
                // When Value is nonzero, a zero is blocked only when it would go at the start
                // without replacing the whole text. Example: caret at 0 in "5" would make "05" and
                // is blocked, but typing 0 after it gives "50". When Value is 0, zero falls
                // through and is blocked.
                if (Value != 0)
                {
                    evt.Handled = selectionLength < count && selectionStart == 0;
                    return;
                }
            }

            // Digits 1 to 9 on either the main keys or the number pad, and Tab, pass through.
            // Every other key reaching this point is blocked below.
            if ((Key.D1 <= k && k <= Key.D9) || (Key.NumPad1 <= k && k <= Key.NumPad9) || k == Key.Tab)
            {
                evt.Handled = false;
                return;
            }

            evt.Handled = true;
        }

        /// <summary>
        /// テキストボックスがフォーカスをもったら全て選択する
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnTextBoxGotFocus(object sender, RoutedEventArgs e)
        {
            // The select-all is deferred through the dispatcher so it runs after the current focus
            // and mouse input processing, which would otherwise replace the selection with a
            // caret.
            Dispatcher.BeginInvoke(new System.Action(() =>
            {
                textBox.SelectAll();
            }));
        }
        #endregion // イベントハンドラ
    }
}
