// Stand-in for Small Basic's runtime library: Shapes, named WPF elements on the graphics window.
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace Microsoft.SmallBasic.Library
{
    [SmallBasicType]
    public static class Shapes
    {
        // Read by extensions through reflection.
        private static Dictionary<string, RotateTransform> _rotateTransformMap = new Dictionary<string, RotateTransform>();

        internal static void ClearTransforms() => _rotateTransformMap.Clear();

        private static void OnShape(string name, Action<FrameworkElement> act) =>
            GraphicsWindow.Invoke(() => { if (GraphicsWindow.GetShape(name) is FrameworkElement shape) act(shape); });

        public static Primitive AddLine(Primitive x1, Primitive y1, Primitive x2, Primitive y2)
        {
            string name = null;
            GraphicsWindow.Invoke(() =>
            {
                name = GraphicsWindow.GenerateNewName("Line");
                Pen pen = GraphicsWindow._pen;
                GraphicsWindow.AddShape(name, new System.Windows.Shapes.Line { Name = name, X1 = x1, Y1 = y1, X2 = x2, Y2 = y2, Stroke = pen.Brush, StrokeThickness = pen.Thickness });
            });
            return name;
        }

        public static void Move(Primitive shapeName, Primitive x, Primitive y) => OnShape(shapeName, shape =>
        {
            shape.BeginAnimation(Canvas.LeftProperty, null);
            shape.BeginAnimation(Canvas.TopProperty, null);
            Canvas.SetLeft(shape, x);
            Canvas.SetTop(shape, y);
        });

        public static void Animate(Primitive shapeName, Primitive x, Primitive y, Primitive duration) => OnShape(shapeName, shape =>
        {
            var time = TimeSpan.FromMilliseconds(System.Math.Max(0, (double)duration));
            shape.BeginAnimation(Canvas.LeftProperty, new DoubleAnimation(x, time) { FillBehavior = FillBehavior.HoldEnd });
            shape.BeginAnimation(Canvas.TopProperty, new DoubleAnimation(y, time) { FillBehavior = FillBehavior.HoldEnd });
        });

        public static void Rotate(Primitive shapeName, Primitive angle) => OnShape(shapeName, shape =>
        {
            if (!_rotateTransformMap.TryGetValue(shapeName, out var rotate))
            {
                if (!(shape.RenderTransform is TransformGroup)) shape.RenderTransform = new TransformGroup();
                rotate = new RotateTransform();
                ((TransformGroup)shape.RenderTransform).Children.Add(rotate);
                shape.RenderTransformOrigin = new Point(0.5, 0.5);
                _rotateTransformMap[shapeName] = rotate;
            }
            rotate.Angle = angle;
        });

        // On the window's thread, where Rotate and Clear change the same map.
        public static void Remove(Primitive shapeName) => GraphicsWindow.Invoke(() =>
        {
            GraphicsWindow.RemoveShape(shapeName);
            _rotateTransformMap.Remove(shapeName);
        });

        public static Primitive GetLeft(Primitive shapeName)
        {
            double left = 0;
            OnShape(shapeName, shape => left = Canvas.GetLeft(shape));
            return double.IsNaN(left) ? 0 : left;
        }

        public static Primitive GetTop(Primitive shapeName)
        {
            double top = 0;
            OnShape(shapeName, shape => top = Canvas.GetTop(shape));
            return double.IsNaN(top) ? 0 : top;
        }
    }
}
