/*
 * Draws a WPF adorner over a canvas element showing a selection's dashed bounding box, eight
 * square resize handles, a rotate handle and coloured control-point circles, and reports which of
 * these lies under a screen point. The owner pushes world-space bounds, rotation, pivot, zoom, pan
 * and control points through UpdateState, which stores them and triggers a redraw. OnRender and
 * both hit-test methods read that shared state and map it to screen space through WorldToScreen.
 * Since the adorner is not hit-test visible, callers must invoke HitTestHandle or
 * GetControlPointIndex themselves with screen points.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Infrastructure.Controls;

public enum HandleType
{
    None,
    TopLeft, Top, TopRight, Right, BottomRight, Bottom, BottomLeft, Left,
    Rotate, Move, ControlPoint
}

public class SelectionAdorner : Adorner
{
    private readonly Pen _pen;
    private readonly Pen _handlePen;
    private readonly Brush _handleFill;
    private readonly Brush _rotateHandleFill;
    private readonly Brush _controlPointFill;
    private const double HandleSize = 8.0;
    private const double RotateHandleOffset = 24.0;

    private Aabb _bounds;
    private double _rotation;
    private Vec2 _pivot;
    private double _zoom;
    private Vec2 _pan;
    /// <summary>
    /// Item1 is the world position and Item2 picks a blue (true) or red (false) fill; the Guid and
    /// int items are not read in this class.
    /// </summary>
    private List<Tuple<Vec2, bool, Guid, int>> _controlPoints = new();

    public SelectionAdorner(UIElement adornedElement) : base(adornedElement)
    {
        _pen = new Pen(Brushes.Lime, 1.0);
        _pen.DashStyle = DashStyles.Dash;
        _pen.Freeze();

        _handlePen = new Pen(Brushes.Black, 1.0);
        _handlePen.Freeze();

        _handleFill = Brushes.White;
        _rotateHandleFill = Brushes.Gold;
        _controlPointFill = Brushes.LightBlue;

        IsHitTestVisible = false; // We handle hit testing manually in the parent for simplicity
    }

    /// <summary>
    /// The list is kept by reference, so later changes by the caller appear on the next render or
    /// hit test without another call.
    /// </summary>
    public void UpdateState(Aabb bounds, double rotation, Vec2 pivot, double zoom, Vec2 pan, List<Tuple<Vec2, bool, Guid, int>> controlPoints)
    {
        _bounds = bounds;
        _rotation = rotation;
        _pivot = pivot;
        _zoom = zoom;
        _pan = pan;
        _controlPoints = controlPoints;
        InvalidateVisual();
    }

    protected override void OnRender(DrawingContext drawingContext)
    {
        base.OnRender(drawingContext);

        // When both corners of the bounds are at the origin, nothing is drawn, control points
        // included.
        if (_bounds.Min.X == 0 && _bounds.Min.Y == 0 && _bounds.Max.X == 0 && _bounds.Max.Y == 0)
            return;

        Point center = WorldToScreen(_pivot);
        
        // Rotation is in degrees about the pivot's screen position; everything drawn before the
        // matching Pop turns with the box.
        drawingContext.PushTransform(new RotateTransform(_rotation, center.X, center.Y));

        Point min = WorldToScreen(_bounds.Min);
        Point max = WorldToScreen(_bounds.Max);
        var rect = new Rect(min, max);

        // Draw bounding box
        drawingContext.DrawRectangle(null, _pen, rect);

        // Draw handles
        DrawHandle(drawingContext, rect.TopLeft);
        DrawHandle(drawingContext, new Point(rect.Left + rect.Width / 2, rect.Top));
        DrawHandle(drawingContext, rect.TopRight);

        DrawHandle(drawingContext, new Point(rect.Right, rect.Top + rect.Height / 2));
        
        DrawHandle(drawingContext, rect.BottomRight);
        DrawHandle(drawingContext, new Point(rect.Left + rect.Width / 2, rect.Bottom));
        DrawHandle(drawingContext, rect.BottomLeft);

        DrawHandle(drawingContext, new Point(rect.Left, rect.Top + rect.Height / 2));

        // Rotate handle
        Point topCenter = new Point(rect.Left + rect.Width / 2, rect.Top);
        Point rotatePoint = new Point(topCenter.X, topCenter.Y - RotateHandleOffset);
        
        drawingContext.DrawLine(_pen, topCenter, rotatePoint);
        DrawCircleHandle(drawingContext, rotatePoint, _rotateHandleFill);

        // Popping here leaves control points unrotated, which is why the hit tests check them
        // against the raw point.
        drawingContext.Pop();

        if (_controlPoints != null)
        {
            foreach (var cp in _controlPoints)
            {
                Point pt = WorldToScreen(cp.Item1);
                var brush = cp.Item2 ? Brushes.Blue : Brushes.Red;
                DrawCircleHandle(drawingContext, pt, brush);
            }
        }
    }

    private void DrawHandle(DrawingContext dc, Point center)
    {
        var rect = new Rect(center.X - HandleSize / 2, center.Y - HandleSize / 2, HandleSize, HandleSize);
        dc.DrawRectangle(_handleFill, _handlePen, rect);
    }

    private void DrawCircleHandle(DrawingContext dc, Point center, Brush fill)
    {
        dc.DrawEllipse(fill, _handlePen, center, HandleSize / 2, HandleSize / 2);
    }

    /// <summary>
    /// Pan is the world point shown at the element's centre. For example, with pan (10,0), zoom 2
    /// and a 400x300 element, world (15,5) maps to ((15-10)*2+200, (5-0)*2+150) = (210,160).
    /// </summary>
    private Point WorldToScreen(Vec2 w)
    {
        double cx = AdornedElement.RenderSize.Width / 2.0;
        double cy = AdornedElement.RenderSize.Height / 2.0;
        double sx = (w.X - _pan.X) * _zoom + cx;
        double sy = (w.Y - _pan.Y) * _zoom + cy;
        return new Point(sx, sy);
    }

    public HandleType HitTestHandle(Point p)
    {
        // Rotate point backwards to check hit test in axis aligned space
        Point center = WorldToScreen(_pivot);
        // Turning p by the negative angle about the same centre undoes the render transform, so
        // the handles can be tested in the axis-aligned rectangle they were drawn in.
        double rad = -_rotation * Math.PI / 180.0;
        double cos = Math.Cos(rad);
        double sin = Math.Sin(rad);
        
        double dx = p.X - center.X;
        double dy = p.Y - center.Y;
        
        Point unrotatedP = new Point(
            center.X + (dx * cos - dy * sin),
            center.Y + (dx * sin + dy * cos)
        );

        Point min = WorldToScreen(_bounds.Min);
        Point max = WorldToScreen(_bounds.Max);
        var rect = new Rect(min, max);

        Point topCenter = new Point(rect.Left + rect.Width / 2, rect.Top);
        Point rotatePoint = new Point(topCenter.X, topCenter.Y - RotateHandleOffset);

        // The rotate handle is tested first and accepts a radius of HandleSize (8), twice its
        // drawn radius of 4. Within each test the first match wins, so on a tiny box where handles
        // overlap, the earlier handle in this order takes the hit.
        if ((unrotatedP - rotatePoint).Length <= HandleSize)
            return HandleType.Rotate;

        if (HitTestRect(unrotatedP, rect.TopLeft)) return HandleType.TopLeft;
        if (HitTestRect(unrotatedP, new Point(rect.Left + rect.Width / 2, rect.Top))) return HandleType.Top;
        if (HitTestRect(unrotatedP, rect.TopRight)) return HandleType.TopRight;

        if (HitTestRect(unrotatedP, new Point(rect.Right, rect.Top + rect.Height / 2))) return HandleType.Right;

        if (HitTestRect(unrotatedP, rect.BottomRight)) return HandleType.BottomRight;
        if (HitTestRect(unrotatedP, new Point(rect.Left + rect.Width / 2, rect.Bottom))) return HandleType.Bottom;
        if (HitTestRect(unrotatedP, rect.BottomLeft)) return HandleType.BottomLeft;

        if (HitTestRect(unrotatedP, new Point(rect.Left, rect.Top + rect.Height / 2))) return HandleType.Left;

        // Control points come after all box handles, so a box handle that overlaps a control point
        // wins.
        if (_controlPoints != null)
        {
            for (int i = 0; i < _controlPoints.Count; i++)
            {
                var cp = _controlPoints[i];
                Point pt = WorldToScreen(cp.Item1);
                if ((p - pt).Length <= HandleSize)
                    return HandleType.ControlPoint;
            }
        }

        return HandleType.None;
    }

    /// <summary>
    /// The test is a square of side HandleSize centred on the handle, matching the drawn square
    /// exactly.
    /// </summary>
    private bool HitTestRect(Point p, Point center)
    {
        return Math.Abs(p.X - center.X) <= HandleSize / 2 && Math.Abs(p.Y - center.Y) <= HandleSize / 2;
    }

    /// <summary>
    /// This uses the same distance test and order as HitTestHandle, so when that returns
    /// ControlPoint for a point and unchanged state, this returns an index of zero or more. It
    /// returns -1 when there are no points or none lies within 8 pixels.
    /// </summary>
    public int GetControlPointIndex(Point p)
    {
        if (_controlPoints != null)
        {
            for (int i = 0; i < _controlPoints.Count; i++)
            {
                var cp = _controlPoints[i];
                Point pt = WorldToScreen(cp.Item1);
                if ((p - pt).Length <= HandleSize)
                    return i;
            }
        }
        return -1;
    }
}
