/*
 * Models a thick curved line built from chained quadratic Bézier pieces in node-local coordinates,
 * as a signed distance field. EvaluateSdf undoes Position, Rotation and Scale, takes the nearest
 * distance over every piece via SdBezierLocal, and subtracts half the Thickness so the curve has
 * width. GetBounds transforms the control points the other way and pads them by half the
 * thickness. Clone copies the point list into the clone's own list.
 */
using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Nodes;

public class BezierNode : SdfNode
{
    /// <summary>
    /// Consecutive pieces share an end point: points 0,1,2 form the first piece, 2,3,4 the second,
    /// and so on, so 2k+1 points give k pieces.
    /// </summary>
    public List<Vec2> Points { get; set; } = new List<Vec2>
    {
        new Vec2(-50f, 0f),
        new Vec2(0f, 50f),
        new Vec2(50f, 0f)
    };
    public float Thickness { get; set; } = 10f;

    /// <summary>
    /// Returns the unsigned distance from pos to the quadratic curve with end points A and C and
    /// control point B. It solves for the curve parameter t closest to pos and clamps t to the 0..1
    /// range.
    /// </summary>
    private static float SdBezierLocal(in Vec2 pos, in Vec2 A, in Vec2 B, in Vec2 C)
    {
        Vec2 a = B - A;
        Vec2 b = A - B * 2f + C;
        Vec2 c = a * 2f;
        Vec2 d = A - pos;

        // kk is the reciprocal of the squared length of the second-order term b. When B is exactly
        // the midpoint of A and C, b is zero, kk becomes infinite, and the curve is measured as
        // the straight segment from A to C.
        float kk = 1f / (b.X * b.X + b.Y * b.Y);
        if (!float.IsFinite(kk))
        {
            Vec2 pa = pos - A;
            Vec2 ca = C - A;
            float caca = ca.X * ca.X + ca.Y * ca.Y;
            // A and C coincide here, so the distance to A is the answer.
            if (caca <= 0f) return pa.Length;
            float ts = Math.Clamp((pa.X * ca.X + pa.Y * ca.Y) / caca, 0f, 1f);
            return (pa - ca * ts).Length;
        }
        float kx = kk * (a.X * b.X + a.Y * b.Y);
        float ky = kk * (2f * (a.X * a.X + a.Y * a.Y) + (d.X * b.X + d.Y * b.Y)) / 3f;
        float kz = kk * (d.X * a.X + d.Y * a.Y);
        float res;

        // p and q reduce the closest-point condition to a depressed cubic in t; the sign of h
        // decides between the one-real-root branch (h >= 0) and the three-real-root branch.
        float p = ky - kx * kx;
        float p3 = p * p * p;
        float q = kx * (2f * kx * kx - 3f * ky) + kz;
        float h = q * q + 4f * p3;

        if (h >= 0f)
        {
            h = MathF.Sqrt(h);
            Vec2 x = (new Vec2(h, -h) - new Vec2(q, q)) / 2f;
            // Each cube root keeps the sign of its input, because MathF.Pow with a negative base
            // and a fractional exponent returns NaN.
            Vec2 uv = new Vec2(MathF.Sign(x.X) * MathF.Pow(MathF.Abs(x.X), 1f / 3f), MathF.Sign(x.Y) * MathF.Pow(MathF.Abs(x.Y), 1f / 3f));
            float t = Math.Clamp(uv.X + uv.Y - kx, 0f, 1f);
            res = (d + (c + b * t) * t).Length;
        }
        else
        {
            float z = MathF.Sqrt(-p);
            // The three real roots come from the trigonometric form; each candidate t is clamped
            // to 0..1, and the smallest squared distance among them wins.
            float v = MathF.Acos(q / (p * z * 2f)) / 3f;
            float m = MathF.Cos(v);
            float n = MathF.Sin(v) * MathF.Sqrt(3f);
            Vec2 t = new Vec2(m + m, -n - m) * z - new Vec2(kx, kx);
            t = new Vec2(Math.Clamp(t.X, 0f, 1f), Math.Clamp(t.Y, 0f, 1f));
            float g = (n - m) * z - kx;
            g = Math.Clamp(g, 0f, 1f);
            
            Vec2 dx = d + (c + b * t.X) * t.X;
            float dist1 = dx.X * dx.X + dx.Y * dx.Y;
            dx = d + (c + b * t.Y) * t.Y;
            float dist2 = dx.X * dx.X + dx.Y * dx.Y;
            dx = d + (c + b * g) * g;
            float dist3 = dx.X * dx.X + dx.Y * dx.Y;
            res = MathF.Sqrt(MathF.Min(dist1, MathF.Min(dist2, dist3)));
        }

        return res;
    }

    public override float EvaluateSdf(Vec2 worldPoint)
    {
        Vec2 p = worldPoint - Position;
        if (System.Math.Abs(Rotation) > 0.001f)
        {
            float rad = Rotation * MathF.PI / 180f;
            float c = MathF.Cos(-rad);
            float s = MathF.Sin(-rad);
            p = new Vec2(p.X * c - p.Y * s, p.X * s + p.Y * c);
        }

        if (System.Math.Abs(Scale - 1f) > 0.001f)
        {
            p = new Vec2(p.X / Scale, p.Y / Scale);
        }

        float d = float.PositiveInfinity;
        int count = Points.Count;
        // Fewer than three points make no complete piece, so the node reports infinite distance
        // and draws nothing.
        if (count < 3) return d;

        // Integer division drops a trailing point that does not complete a piece. With 4 points,
        // (4-1)/2 = 1 piece uses points 0..2 and point 3 is ignored; with 5 points there are 2
        // pieces.
        for (int i = 0; i < (count - 1) / 2; i++)
        {
            var A = Points[2 * i];
            var B = Points[2 * i + 1];
            var C = Points[2 * i + 2];

            float segDist = SdBezierLocal(in p, in A, in B, in C);
            d = System.Math.Min(d, segDist);
        }

        // Half the thickness is subtracted to turn the centre line into a band, and Scale brings
        // the result back to canvas units. With Thickness 10, a point 8 local units from the curve
        // at Scale 2 gives (8 - 5) * 2 = 6.
        return (d - Thickness * 0.5f) * Scale;
    }

    public override Aabb GetBounds()
    {
        // An empty point list yields a zero-size box at Position.
        if (Points.Count == 0) return new Aabb(Position, Position);

        float minX = float.PositiveInfinity;
        float minY = float.PositiveInfinity;
        float maxX = float.NegativeInfinity;
        float maxY = float.NegativeInfinity;

        float rad = Rotation * MathF.PI / 180f;
        float c = MathF.Cos(rad);
        float s = MathF.Sin(rad);
        bool hasRot = System.Math.Abs(Rotation) > 0.001f;

        foreach (var v in Points)
        {
            float vx = v.X * Scale;
            float vy = v.Y * Scale;
            float px, py;
            if (hasRot)
            {
                px = vx * c - vy * s + Position.X;
                py = vx * s + vy * c + Position.Y;
            }
            else
            {
                px = vx + Position.X;
                py = vy + Position.Y;
            }

            minX = System.Math.Min(minX, px);
            minY = System.Math.Min(minY, py);
            maxX = System.Math.Max(maxX, px);
            maxY = System.Math.Max(maxY, py);
        }

        // The box covers the transformed control points, which enclose each quadratic piece, and
        // then grows by half the scaled thickness.
        float extra = Thickness * 0.5f * Scale;
        return new Aabb(minX - extra, minY - extra, maxX + extra, maxY + extra);
    }

    public override SdfNode Clone()
    {
        var clone = new BezierNode
        {
            Name = Name,
            Visible = Visible,
            Locked = Locked,
            LayerId = LayerId,
            Position = Position,
            Rotation = Rotation,
            Scale = Scale,
            BlendMode = BlendMode,
            Smoothing = Smoothing,
            CarveOffset = CarveOffset,
            FillColor = FillColor,
            StrokeColor = StrokeColor,
            StrokeEnabled = StrokeEnabled,
            Thickness = Thickness
        };
        // The initializer already filled the clone's list with the three default points, so it is
        // cleared first. The clone keeps its own list, so adding or removing points on one node
        // does not affect the other.
        clone.Points.Clear();
        clone.Points.AddRange(Points);
        return clone;
    }
}
