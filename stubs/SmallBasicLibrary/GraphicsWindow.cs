// Stand-in for Small Basic's runtime library: GraphicsWindow, a plain WPF window with one canvas.
// It is no renderer of its own: what Draw and Fill members draw goes into a bitmap under the
// canvas (so GetPixel reads it back), and shapes and controls are WPF elements on the canvas.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using Microsoft.SmallBasic.Library.Internal;

namespace Microsoft.SmallBasic.Library
{
    [SmallBasicType]
    public static class GraphicsWindow
    {
        // Read and called by extensions through reflection.
        private static bool _windowCreated;
        private static Window _window;
        private static Canvas _mainCanvas;
        private static Dictionary<string, UIElement> _objectsMap = new Dictionary<string, UIElement>();
        internal static Pen _pen;
        private static Brush _fillBrush;
        private static FontFamily _fontFamily;
        private static FontStyle _fontStyle = FontStyles.Normal;
        private static FontWeight _fontWeight = FontWeights.Bold;
        private static double _fontSize = 12;
        private static Dictionary<string, ScaleTransform> _scaleTransformMap = new Dictionary<string, ScaleTransform>();

        private static Thread _windowThread;
        private static Dispatcher _dispatcher;
        private static RenderTargetBitmap _drawing;
        private static Image _drawingImage;
        private static Color _background = Colors.White;
        private static readonly Random _random = new Random();
        private static int _lastNameId;
        private static SmallBasicCallback _mouseDown, _keyDown;
        private static double _mouseX, _mouseY;
        private static string _lastKey = "";

        internal static Thread WindowThread => _windowThread;

        private static void CreateWindow()
        {
            if (_windowCreated) return;
            var ready = new ManualResetEvent(false);
            _windowThread = new Thread(() =>
            {
                _dispatcher = Dispatcher.CurrentDispatcher;
                _pen = new Pen(Brushes.Black, 2);
                _fillBrush = Brushes.SlateBlue;
                _fontFamily = new FontFamily("Tahoma");
                _mainCanvas = new Canvas { Width = 624, Height = 441, Background = new SolidColorBrush(_background), ClipToBounds = true };
                _drawingImage = new Image();
                _mainCanvas.Children.Add(_drawingImage);
                NewDrawing(624, 441);
                _window = new Window { Title = "Small Basic Graphics Window", Content = _mainCanvas, SizeToContent = SizeToContent.WidthAndHeight, ResizeMode = ResizeMode.CanMinimize };
                _window.MouseDown += (s, e) =>
                {
                    Point at = e.GetPosition(_mainCanvas);
                    _mouseX = at.X;
                    _mouseY = at.Y;
                    _mouseDown?.Invoke();
                };
                _window.KeyDown += (s, e) =>
                {
                    _lastKey = (e.Key == Key.System ? e.SystemKey : e.Key).ToString();
                    _keyDown?.Invoke();
                };
                _window.Closed += (s, e) => _dispatcher.InvokeShutdown();
                _window.Show();
                ready.Set();
                Dispatcher.Run();
            });
            _windowThread.SetApartmentState(ApartmentState.STA);
            _windowThread.IsBackground = true;
            _windowThread.Start();
            ready.WaitOne();
            _windowCreated = true;
        }

        // Runs the function on the window's thread and hands back its result.
        private static object InvokeWithReturn(InvokeHelperWithReturn invokeDelegate)
        {
            CreateWindow();
            return _dispatcher.CheckAccess() ? invokeDelegate() : _dispatcher.Invoke(invokeDelegate);
        }

        internal static void Invoke(Action action) => InvokeWithReturn(() => { action(); return null; });

        internal static string GenerateNewName(string prefix)
        {
            string name;
            do name = prefix + Interlocked.Increment(ref _lastNameId); while (_objectsMap.ContainsKey(name));
            return name;
        }

        internal static void AddShape(string name, UIElement shape) => Invoke(() =>
        {
            _objectsMap[name] = shape;
            _mainCanvas.Children.Add(shape);
        });

        internal static UIElement GetShape(string name) => _objectsMap.TryGetValue(name, out var shape) ? shape : null;

        internal static void RemoveShape(string name) => Invoke(() =>
        {
            if (_objectsMap.TryGetValue(name, out var shape)) _mainCanvas.Children.Remove(shape);
            _objectsMap.Remove(name);
        });

        // Colour names such as "Ivory" and "#RRGGBB" (or "#AARRGGBB"); anything else is black.
        private static Color GetColorFromString(string color)
        {
            try { return (Color)ColorConverter.ConvertFromString(color); }
            catch (FormatException) { return Colors.Black; }
            catch (NullReferenceException) { return Colors.Black; }
        }

        private static string ToText(Color color) => $"#{color.R:X2}{color.G:X2}{color.B:X2}";

        private static Brush BrushOf(string color)
        {
            var brush = new SolidColorBrush(GetColorFromString(color));
            brush.Freeze();
            return brush;
        }

        // The drawing bitmap; a new one keeps what the old one held.
        private static void NewDrawing(double width, double height)
        {
            var drawing = new RenderTargetBitmap(System.Math.Max(1, (int)width), System.Math.Max(1, (int)height), 96, 96, PixelFormats.Pbgra32);
            if (_drawing != null)
            {
                var old = new DrawingVisual();
                using (DrawingContext context = old.RenderOpen()) context.DrawImage(_drawing, new Rect(0, 0, _drawing.PixelWidth, _drawing.PixelHeight));
                drawing.Render(old);
            }
            _drawing = drawing;
            _drawingImage.Source = drawing;
        }

        private static void Draw(Action<DrawingContext> paint) => Invoke(() =>
        {
            var visual = new DrawingVisual();
            using (DrawingContext context = visual.RenderOpen()) paint(context);
            _drawing.Render(visual);
        });

        private static FormattedText TextOf(string text) =>
            new FormattedText(text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                new Typeface(_fontFamily, _fontStyle, _fontWeight, FontStretches.Normal), _fontSize, _fillBrush, 1.0);

        public static Primitive Title { set => Invoke(() => _window.Title = value); }

        public static Primitive BackgroundColor
        {
            set => Invoke(() =>
            {
                _background = GetColorFromString(value);
                _mainCanvas.Background = new SolidColorBrush(_background);
            });
        }

        public static Primitive Width
        {
            get => (double)InvokeWithReturn(() => _mainCanvas.Width);
            set => Invoke(() => { _mainCanvas.Width = value; NewDrawing(value, _mainCanvas.Height); });
        }

        public static Primitive Height
        {
            get => (double)InvokeWithReturn(() => _mainCanvas.Height);
            set => Invoke(() => { _mainCanvas.Height = value; NewDrawing(_mainCanvas.Width, value); });
        }

        public static Primitive Top { set => Invoke(() => _window.Top = value); }

        public static Primitive Left { set => Invoke(() => _window.Left = value); }

        public static Primitive BrushColor { set => Invoke(() => _fillBrush = BrushOf(value)); }

        public static Primitive PenColor { set => Invoke(() => _pen = new Pen(BrushOf(value), _pen.Thickness)); }

        public static Primitive PenWidth { set => Invoke(() => _pen = new Pen(_pen.Brush, value)); }

        public static Primitive FontSize { set => Invoke(() => _fontSize = System.Math.Max(1, (double)value)); }

        public static Primitive FontName { set => Invoke(() => _fontFamily = new FontFamily(value)); }

        public static Primitive MouseX => _mouseX;

        public static Primitive MouseY => _mouseY;

        public static Primitive LastKey => _lastKey;

        // Each event holds one handler: adding one replaces the one before.
        public static event SmallBasicCallback MouseDown { add { CreateWindow(); _mouseDown = value; } remove { _mouseDown = null; } }

        public static event SmallBasicCallback KeyDown { add { CreateWindow(); _keyDown = value; } remove { _keyDown = null; } }

        public static void DrawText(Primitive x, Primitive y, Primitive text) =>
            Draw(c => c.DrawText(TextOf(text), new Point(x, y)));

        public static void DrawBoundText(Primitive x, Primitive y, Primitive width, Primitive text) =>
            Draw(c =>
            {
                FormattedText formatted = TextOf(text);
                formatted.MaxTextWidth = System.Math.Max(1, (double)width);
                c.DrawText(formatted, new Point(x, y));
            });

        public static void DrawLine(Primitive x1, Primitive y1, Primitive x2, Primitive y2) =>
            Draw(c => c.DrawLine(_pen, new Point(x1, y1), new Point(x2, y2)));

        public static void FillRectangle(Primitive x, Primitive y, Primitive width, Primitive height) =>
            Draw(c => c.DrawRectangle(_fillBrush, null, new Rect(x, y, System.Math.Max(0, (double)width), System.Math.Max(0, (double)height))));

        // Takes an ImageList name or a file path, drawn at its size in pixels.
        public static void DrawImage(Primitive imageName, Primitive x, Primitive y) =>
            Draw(c =>
            {
                BitmapSource image = ImageList.GetImage(imageName);
                if (image != null) c.DrawImage(image, new Rect(x, y, image.PixelWidth, image.PixelHeight));
            });

        public static Primitive GetPixel(Primitive x, Primitive y) =>
            (string)InvokeWithReturn(() =>
            {
                int px = x, py = y;
                if (px < 0 || py < 0 || px >= _drawing.PixelWidth || py >= _drawing.PixelHeight) return ToText(_background);
                var pixel = new byte[4];
                _drawing.CopyPixels(new Int32Rect(px, py, 1, 1), pixel, 4, 0);
                // Premultiplied BGRA over the background.
                double alpha = pixel[3] / 255.0;
                byte Mix(byte drawn, byte under) => (byte)System.Math.Round(System.Math.Min(255, drawn + under * (1 - alpha)));
                return ToText(Color.FromRgb(Mix(pixel[2], _background.R), Mix(pixel[1], _background.G), Mix(pixel[0], _background.B)));
            });

        public static Primitive GetColorFromRGB(Primitive red, Primitive green, Primitive blue)
        {
            byte Channel(int value) => (byte)System.Math.Max(0, System.Math.Min(255, value));
            return ToText(Color.FromRgb(Channel(red), Channel(green), Channel(blue)));
        }

        public static Primitive GetRandomColor()
        {
            lock (_random) return ToText(Color.FromRgb((byte)_random.Next(256), (byte)_random.Next(256), (byte)_random.Next(256)));
        }

        // Removes every shape and control and wipes the drawing.
        public static void Clear() => Invoke(() =>
        {
            _mainCanvas.Children.Clear();
            _mainCanvas.Children.Add(_drawingImage);
            _objectsMap.Clear();
            _scaleTransformMap.Clear();
            Shapes.ClearTransforms();
            _drawing = null;
            NewDrawing(_mainCanvas.Width, _mainCanvas.Height);
        });

        public static void ShowMessage(Primitive text, Primitive title) =>
            Invoke(() => MessageBox.Show(_window, text, title));
    }
}
