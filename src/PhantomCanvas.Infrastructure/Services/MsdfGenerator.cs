/*
 * Builds a multi-channel signed distance texture from a caller-supplied signed distance function.
 * Tracer samples the function on a lattice that extends past the output by a margin. It then
 * traces closed zero contours with marching squares on a lattice Subdivision times finer. Each
 * loop is snapped onto the contour with Newton steps, its corner runs are collapsed into
 * reconstructed corner points, and it is split into colored polylines. Distances measures
 * per-channel signed distances to those polylines, and Correct equalizes texels whose channels
 * would flip sign between neighbors. The coarse whole-texel samples held by Tracer serve as the
 * far-field value, the fallback for corrections and the returned Distances array.
 */
using System.Threading;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>
/// Generates multi-channel signed distance fields from vector outlines.
/// </summary>
public static class MsdfGenerator
{
    /// <summary>
    /// Number of fine lattice steps per texel. It also sets the Newton step limit in Refine, the
    /// minimum bucket size in Distances and the 2-texel skip threshold in Trace.
    /// </summary>
    public const int Subdivision = 4;

    /// <summary>
    /// Cap for samples. Non-finite values, values above it and every lattice border point become
    /// Far, so the border is always outside and every traced contour closes inside the lattice.
    /// </summary>
    private const float Far = 1.0e6f;

    // Edge color bits
    private const int Red = 1;
    private const int Green = 2;
    private const int Blue = 4;
    /// <summary>
    /// Bit k selects output channel k, matching the 1 &lt;&lt; channel test in Distances. White
    /// feeds all three channels, and any two of Cyan, Magenta and Yellow share exactly one channel.
    /// </summary>
    private const int White = Red | Green | Blue;
    private const int Cyan = Green | Blue;
    private const int Magenta = Red | Blue;
    private const int Yellow = Red | Green;

    /// <param name="distance">Single-channel distance field with negative inside.</param>
    /// <param name="range">Distances beyond this magnitude are exact; field must be valid for |d| ≤ range + 1.</param>
    public static Result Generate(Func<double, double, float> distance, int width, int height, float range, CancellationToken cancellationToken = default)
    {
        ArgumentNullException.ThrowIfNull(distance);

        // Contours and samples must reach range + 1 beyond the output, plus rounding. For example,
        // range 4 gives margin 6, so a 256-wide output is traced on a 268-wide coarse grid.
        var coarseMargin = (int)MathF.Ceiling(range) + 2;
        // The constructor samples the whole coarse lattice eagerly, which Trace and Coarse both
        // rely on.
        var tracer = new Tracer(distance, width, height, coarseMargin, cancellationToken);
        var loops = tracer.Trace();

        var edges = new List<Edge>();
        var cornerCount = 0;
        foreach (var coarse in loops)
        {
            cancellationToken.ThrowIfCancellationRequested();
            // Refine and RebuildCorners sample through Tracer.Sample, so infinite values arrive as
            // Far.
            var points = Refine(coarse, tracer.Sample);
            // Loops that collapse below three points add no edges but are still counted in
            // Result.Contours.
            if (points.Count < 3)
                continue;

            // RebuildCorners rewrites points in place, and the returned flags line up with the
            // rewritten list, not with the refined one.
            var corners = RebuildCorners(points, tracer.Sample);
            cornerCount += corners.Count(c => c);
            Color(points, corners, edges);
        }

        // Crops the coarse field to the output, dropping the margin on every side.
        var exact = new float[width * height];
        for (var y = 0; y < height; y++)
            for (var x = 0; x < width; x++)
                exact[y * width + x] = tracer.Coarse(x, y);

        // Texels at or beyond range + 1 from the contour copy the coarse value, Far included, into
        // all three channels.
        var channels = Distances(edges, exact, width, height, range, coarseMargin, cancellationToken);
        Correct(channels, exact, width, height, range);

        // Only the returned coarse array turns Far into infinity. Channels that copied Far keep
        // the finite cap.
        for (var i = 0; i < exact.Length; i++)
            if (exact[i] >= Far)
                exact[i] = float.PositiveInfinity;

        return new Result(channels, exact, loops.Count, cornerCount);
    }

    /// <summary>
    /// Median of three, for example (1, -2, 3): min(1,-2) = -2, max(1,-2) = 1, min(1,3) = 1, and
    /// max(-2,1) gives 1.
    /// </summary>
    public static float Median(float a, float b, float c) =>
        MathF.Max(MathF.Min(a, b), MathF.Min(MathF.Max(a, b), c));

    /// <summary>Snaps a coarse outline onto the zero contour with Newton steps.</summary>
    private static List<(double X, double Y)> Refine(List<(double X, double Y)> loop, Func<double, double, float> distance)
    {
        // Central-difference offset in texels for the gradient estimate.
        const double Step = 0.05;
        var refined = new List<(double X, double Y)>(loop.Count);
        foreach (var point in loop)
        {
            var (x, y) = point;
            var value = distance(x, y);
            // At most two Newton steps, skipped entirely once the sample is within 1e-6 of zero.
            for (var iteration = 0; iteration < 2 && Math.Abs(value) > 1e-6; iteration++)
            {
                var gx = (distance(x + Step, y) - distance(x - Step, y)) / (2 * Step);
                var gy = (distance(x, y + Step) - distance(x, y - Step)) / (2 * Step);
                var magnitude = gx * gx + gy * gy;
                if (magnitude < 1e-6)
                    break;
                // Newton step along the gradient, delta = -value * grad / |grad|².
                var deltaX = -value * gx / magnitude;
                var deltaY = -value * gy / magnitude;
                // With Subdivision 4, this rejects steps longer than 0.125 texel (half a fine
                // cell), so a point cannot jump to another part of the contour.
                if (deltaX * deltaX + deltaY * deltaY > 0.25 / (Subdivision * Subdivision))
                    break;

                var nextX = x + deltaX;
                var nextY = y + deltaY;
                var next = distance(nextX, nextY);
                // A step is kept only if it lowers |value|. Otherwise the point stays where it
                // was.
                if (Math.Abs(next) >= Math.Abs(value))
                    break;
                x = nextX;
                y = nextY;
                value = next;
            }

            // Points closer than 0.04 texel to the last kept point are dropped, so Turn never sees
            // near-zero segments.
            if (refined.Count == 0 || Distance(refined[^1], (x, y)) >= 0.04)
                refined.Add((x, y));
        }

        // Trims tail points that coincide with the start, because the loop is implicitly closed.
        while (refined.Count > 1 && Distance(refined[^1], refined[0]) < 0.04)
            refined.RemoveAt(refined.Count - 1);

        return refined;
    }

    /// <summary>
    /// Replaces detected corners with explicitly reconstructed points.
    /// The coarse contour bends sharply at every corner, which is exactly where the linear
    /// Newton walk stalls on the zero contour. Both sides are followed behind the corner to
    /// points in general position (where the contour is locally straight, so the walk is
    /// well conditioned), and the sides are intersected there to recover the corner itself.
    /// </summary>
    /// <returns>Which points are corners, so that only they split the channel assignment.</returns>
    private static bool[] RebuildCorners(List<(double X, double Y)> points, Func<double, double, float> distance)
    {
        // Turns below this angle count as straight contour.
        const double Threshold = 0.10471975511965977;   // 6°

        var count = points.Count;
        // Small loops keep the turn buffer on the stack.
        Span<double> turn = count <= 128 ? stackalloc double[count] : new double[count];
        for (var i = 0; i < count; i++)
            turn[i] = Turn(points[(i + count - 1) % count], points[i], points[(i + 1) % count]);

        // Scanning starts at a straight point so that no corner run wraps across the start. With
        // no straight point at all, no corners are reported. ToArray copies because a Span cannot
        // be passed to FindIndex.
        var start = Array.FindIndex(turn.ToArray(), t => Math.Abs(t) < Threshold);
        if (start < 0)
            return new bool[count];

        // A corner can be detected at several adjacent points (shortest-diagonal rasterization
        // wobbles). Each run of adjacent same-sign turns is merged into a single corner.
        var candidates = new List<(int Start, int End, (double X, double Y) Corner)>();
        // Visits each point exactly once, consuming a whole run at a time.
        for (var walked = 0; walked < count;)
        {
            var i = (start + walked) % count;
            if (Math.Abs(turn[i]) < Threshold)
            {
                walked++;
                continue;
            }
            var sign = Math.Sign(turn[i]);
            var length = 0;
            var total = 0d;
            var arc = 0d;
            while (walked + length < count)
            {
                var j = (start + walked + length) % count;
                if (Math.Abs(turn[j]) < Threshold || Math.Sign(turn[j]) != sign)
                    break;
                // total sums the run's turns, and arc sums the path length from its first point to
                // its last.
                total += turn[j];
                if (length > 0)
                    arc += Distance(points[(j + count - 1) % count], points[j]);
                length++;
            }
            var first = i;
            var last = (start + walked + length - 1) % count;
            walked += length;
            // A run becomes a corner only if it turns at least 15° in total within at most 0.75
            // texel.
            if (Math.Abs(total) < 0.2617993877991494 || arc > 0.75)   // 15°
                continue;

            var (incomingX, incomingY) = Behind(points, first, -1);
            var (outgoingX, outgoingY) = Behind(points, last, 1);
            var (ax, ay) = points[first];
            var (bx, by) = points[last];
            // u is the incoming side direction ending at the run's first point, and v is the
            // outgoing side direction starting at its last point.
            var ux = ax - incomingX;
            var uy = ay - incomingY;
            var vx = outgoingX - bx;
            var vy = outgoingY - by;
            var det = ux * vy - uy * vx;
            // near-parallel sides (a shallow pinch, not a corner) meet beyond the grid
            if (Math.Abs(det) < 1e-12)
                continue;
            // Solves a + t·u = b + s·v for t by Cramer's rule, t = ((b − a) × v) / (u × v).
            var offset = ((bx - ax) * vy - (by - ay) * vx) / det;
            var corner = (ax + offset * ux, ay + offset * uy);
            // Rejects intersections behind the incoming side or more than one texel from either
            // end of the run.
            if (offset < -1e-9 || Distance(corner, (ax, ay)) > 1.0 || Distance(corner, (bx, by)) > 1.0)
                continue;
            // The reconstructed corner must itself lie within 0.1 of the zero contour.
            if (Math.Abs(distance(corner.Item1, corner.Item2)) > 0.1)
                continue;
            candidates.Add((first, last, corner));
        }

        if (candidates.Count == 0)
            return new bool[count];

        var remove = new bool[count];
        var replacement = new Dictionary<int, (double X, double Y)>();
        foreach (var (first, last, corner) in candidates)
        {
            // Marks the run from first to last inclusive, wrapping past the end of the list.
            for (var i = first; ; i = (i + 1) % count)
            {
                remove[i] = true;
                if (i == last)
                    break;
            }
            // The corner takes the slot of the run's first point, so output order is kept even
            // though that point is also marked for removal.
            replacement[first] = corner;
        }

        var kept = new List<(double X, double Y)>(count);
        var corners = new List<bool>(count);
        for (var i = 0; i < count; i++)
        {
            if (replacement.TryGetValue(i, out var corner))
            {
                kept.Add(corner);
                corners.Add(true);
            }
            else if (!remove[i])
            {
                kept.Add(points[i]);
                corners.Add(false);
            }
        }
        // Overwrites the caller's list so that the points and the returned flags share one
        // indexing.
        points.Clear();
        points.AddRange(kept);
        return corners.ToArray();
    }

    /// <summary>Walks from a contour point in the given direction until a point lies far enough away.</summary>
    private static (double X, double Y) Behind(List<(double X, double Y)> points, int index, int direction)
    {
        const double Travel = 0.2;   // enough to leave the coarse bend

        var count = points.Count;
        var target = index;
        // Walks at most count − 1 steps. If no point reaches Travel, the last point visited is
        // returned.
        for (var walked = 1; walked < count; walked++)
        {
            // The double modulo keeps the index non-negative when walking backward.
            target = ((index + direction * walked) % count + count) % count;
            if (Distance(points[target], points[index]) >= Travel)
                break;
        }
        return points[target];
    }

    /// <summary>Signed tangent-line turn at <paramref name="second"/>.</summary>
    private static double Turn((double X, double Y) first, (double X, double Y) second, (double X, double Y) third)
    {
        var ax = second.X - first.X;
        var ay = second.Y - first.Y;
        var bx = third.X - second.X;
        var by = third.Y - second.Y;
        // atan2(cross, dot) is the signed angle between successive segments in (−π, π]: 0 when
        // straight, ±π/2 at a right angle.
        return Math.Atan2(ax * by - ay * bx, ax * bx + ay * by);
    }

    private static double Distance((double X, double Y) first, (double X, double Y) second) =>
        Math.Sqrt((first.X - second.X) * (first.X - second.X) + (first.Y - second.Y) * (first.Y - second.Y));

    /// <summary>Assigns channels: smooth runs get white, runs between consecutive corners get one color each.</summary>
    private static void Color(List<(double X, double Y)> points, bool[] corners, List<Edge> edges)
    {
        var n = points.Count;
        var order = Enumerable.Range(0, n).Where(i => corners[i]).ToArray();
        if (order.Length == 0)
        {
            // A loop without corners becomes one closed white polyline, with the first point
            // repeated at the end.
            edges.Add(Line([.. Enumerable.Range(0, n + 1).Select(i => points[i % n])], White, closed: true));
            return;
        }

        var runs = new List<List<(double X, double Y)>>();
        // Each run spans from one corner to the next inclusive, so neighboring runs share their
        // corner point. With a single corner, last equals first, and the run becomes the whole
        // loop from the corner back to itself.
        for (var k = 0; k < order.Length; k++)
        {
            var first = order[k];
            var last = order[(k + 1) % order.Length];
            if (last <= first)
                last += n;
            runs.Add([.. Enumerable.Range(first, last - first + 1).Select(i => points[i % n])]);
        }

        if (runs.Count == 1)
        {
            var loop = runs[0];
            // Bisects the longest segment until three pieces of at least two points each are
            // possible.
            while (loop.Count < 4)
            {
                var longest = Enumerable.Range(0, loop.Count - 1).MaxBy(i => Distance(loop[i], loop[i + 1]));
                loop.Insert(longest + 1, ((loop[longest].X + loop[longest + 1].X) / 2, (loop[longest].Y + loop[longest + 1].Y) / 2));
            }
            var arc = new double[loop.Count];
            for (var i = 1; i < loop.Count; i++)
                arc[i] = arc[i - 1] + Distance(loop[i - 1], loop[i]);
            // The clamps keep 1 ≤ cutA < cutB ≤ Count − 2. For example, a 4-point loop gives cutA
            // 1 and cutB 2, which yields the pieces [0,1], [1,2] and [2,3].
            var cutA = Math.Clamp(Array.FindIndex(arc, a => a >= arc[^1] / 3), 1, loop.Count - 3);
            var cutB = Math.Clamp(Array.FindIndex(arc, a => a >= arc[^1] * 2 / 3), cutA + 1, loop.Count - 2);
            // The pieces touching the single corner are Magenta and Yellow, which share only the
            // red channel.
            edges.Add(Line(loop.GetRange(0, cutA + 1), Magenta));
            edges.Add(Line(loop.GetRange(cutA, cutB - cutA + 1), White));
            edges.Add(Line(loop.GetRange(cutB, loop.Count - cutB), Yellow));
            return;
        }

        // Cycles Cyan, Magenta, Yellow. If the last run would come back to Cyan next to the first
        // run, it takes Magenta instead. For example, four runs get C, M, Y, M.
        var colors = new[] { Cyan, Magenta, Yellow };
        var chosen = 0;
        for (var i = 0; i < runs.Count; i++)
        {
            if (i > 0)
            {
                chosen = (chosen + 1) % 3;
                if (i == runs.Count - 1 && chosen == 0)
                    chosen = 1;                           // keep adjacent runs from sharing one channel
            }
            edges.Add(Line(runs[i], colors[chosen]));
        }
    }

    /// <summary>
    /// Copies the points into separate coordinate arrays. Only the cornerless white loop is marked
    /// closed.
    /// </summary>
    private static Edge Line(List<(double X, double Y)> line, int color, bool closed = false) =>
        new([.. line.Select(p => p.X)], [.. line.Select(p => p.Y)], color, closed);

    /// <summary>
    /// For each texel, the per-channel signed distance to the edges of that channel.
    /// An edge only influences nearby texels, so the screen is binned and only overlapping bins are tested.
    /// </summary>
    private static float[] Distances(List<Edge> edges, float[] field, int width, int height, float range, int margin, CancellationToken cancellationToken)
    {
        // Distances are resolved up to one texel past range. Beyond that the coarse field is used.
        var reach = range + 1;
        // Buckets are square, at least Subdivision texels or reach wide, in texel coordinates
        // shifted by the margin.
        var cell = Math.Max((double)reach, Subdivision);
        var columns = (int)Math.Ceiling((width + 2 * margin) / cell) + 1;
        var rows = (int)Math.Ceiling((height + 2 * margin) / cell) + 1;
        var buckets = new List<Piece>[columns * rows];
        foreach (var edge in edges)
            for (var segment = 0; segment + 1 < edge.X.Length; segment++)
            {
                var left = Math.Min(edge.X[segment], edge.X[segment + 1]);
                var right = Math.Max(edge.X[segment], edge.X[segment + 1]);
                var top = Math.Min(edge.Y[segment], edge.Y[segment + 1]);
                var bottom = Math.Max(edge.Y[segment], edge.Y[segment + 1]);
                // Each segment is registered in every bucket its bounding box overlaps.
                for (var row = Index(top, rows); row <= Index(bottom, rows); row++)
                    for (var column = Index(left, columns); column <= Index(right, columns); column++)
                        (buckets[row * columns + column] ??= []).Add(new Piece(edge, segment));
            }

        // Clamping sends coordinates outside the margined area to the border buckets instead of
        // out of range.
        int Index(double value, int count) => Math.Clamp((int)Math.Floor((value + margin) / cell), 0, count - 1);

        var channels = new float[width * height * 3];
        // Rows run in parallel. Each writes only its own texels, and the buckets are only read.
        Parallel.For(0, height, new ParallelOptions { CancellationToken = cancellationToken }, y =>
        {
            Span<double> distance = stackalloc double[3];
            Span<double> parameter = stackalloc double[3];
            Span<double> sign = stackalloc double[3];
            for (var x = 0; x < width; x++)
            {
                var index = y * width + x;
                var coarse = field[index];
                var target = index * 3;
                if (Math.Abs(coarse) >= reach)
                {
                    channels[target] = channels[target + 1] = channels[target + 2] = coarse;
                    continue;
                }

                distance.Fill(double.MaxValue);
                parameter.Fill(double.MaxValue);
                // A channel with no edge of its color within reach keeps ±reach, signed like the
                // coarse sample.
                sign.Fill(coarse < 0 ? -reach : reach);
                // Only buckets overlapping the square of half-side reach around the texel are
                // searched.
                for (var row = Index(y - reach, rows); row <= Index(y + reach, rows); row++)
                    for (var column = Index(x - reach, columns); column <= Index(x + reach, columns); column++)
                    {
                        var bucket = buckets[row * columns + column];
                        if (bucket is null)
                            continue;
                        foreach (var piece in bucket)
                        {
                            var edge = piece.Edge;
                            var segment = piece.Index;
                            var ax = edge.X[segment];
                            var ay = edge.Y[segment];
                            var dx = edge.X[segment + 1] - ax;
                            var dy = edge.Y[segment + 1] - ay;
                            var squared = dx * dx + dy * dy;
                            if (squared < 1e-18)
                                continue;
                            // Projection parameter onto the segment, clamped to find the nearest
                            // point.
                            var along = ((x - ax) * dx + (y - ay) * dy) / squared;
                            var clamped = Math.Clamp(along, 0, 1);
                            var offsetX = x - (ax + clamped * dx);
                            var offsetY = y - (ay + clamped * dy);
                            var magnitude = Math.Sqrt(offsetX * offsetX + offsetY * offsetY);
                            if (magnitude > reach)
                                continue;
                            // Tie-breaker for segments meeting at a shared endpoint. It is 0 when
                            // the nearest point lies inside the segment, otherwise |cos| between
                            // the segment and the offset, and smaller wins.
                            var orthogonal = clamped == along || magnitude < 1e-12 ? 0 : Math.Abs((dx * offsetX + dy * offsetY) / (Math.Sqrt(squared) * magnitude));
                            for (var channel = 0; channel < 3; channel++)
                            {
                                if ((edge.Color & (1 << channel)) == 0)
                                    continue;
                                // A segment wins if it is closer by more than 1e-9, or equally
                                // close with a smaller tie-breaker.
                                if (magnitude < distance[channel] - 1e-9 ||
                                    (Math.Abs(magnitude - distance[channel]) <= 1e-9 && orthogonal < parameter[channel]))
                                {
                                    distance[channel] = magnitude;
                                    parameter[channel] = orthogonal;
                                    // Stores the signed distance itself, so each channel holds a
                                    // distance in texels, not a normalized value.
                                    sign[channel] = Signed(edge, segment, along, x, y, magnitude);
                                }
                            }
                        }
                    }
                for (var channel = 0; channel < 3; channel++)
                    channels[target + channel] = (float)sign[channel];
            }
        });

        return channels;
    }

    /// <summary>Sign from the cross product of edge direction and target, falling back to the segment start.</summary>
    private static double Signed(Edge edge, int segment, double parameter, double x, double y, double distance)
    {
        var ax = edge.X[segment];
        var ay = edge.Y[segment];
        var ex = edge.X[segment + 1] - ax;
        var ey = edge.Y[segment + 1] - ay;
        var along = Math.Clamp(parameter, 0, 1);
        // The sign of the cross product of the edge direction with the offset from the nearest
        // point decides which side the texel lies on.
        var cross = ex * (y - (ay + along * ey)) - ey * (x - (ax + along * ex));
        if (Math.Abs(cross) < 1e-12)
            cross = ex * (y - ay) - ey * (x - ax);
        var result = cross < 0 ? -distance : distance;
        // Closed loops have no free ends, so the endpoint distance stands.
        if (edge.Closed)
            return result;

        // Past the ends of an open edge, the signed distance to the extended edge line
        // replaces the endpoint distance where it is not larger.
        var length = Math.Sqrt(ex * ex + ey * ey);
        // Unit direction of the segment. line uses the same cross-product sign convention, so it
        // is the signed perpendicular distance to the extended segment.
        var normalX = ex / length;
        var normalY = ey / length;
        if (segment == 0 && parameter < 0)
        {
            var px = x - ax;
            var py = y - ay;
            // Applies only when the texel lies behind the open edge's start along its direction.
            if (px * normalX + py * normalY < 0)
            {
                var line = normalX * py - normalY * px;
                if (Math.Abs(line) <= Math.Abs(result))
                    result = line;
            }
        }
        if (segment == edge.X.Length - 2 && parameter > 1)
        {
            var px = x - edge.X[segment + 1];
            var py = y - edge.Y[segment + 1];
            // Applies only when the texel lies ahead of the open edge's end.
            if (px * normalX + py * normalY > 0)
            {
                var line = normalX * py - normalY * px;
                if (Math.Abs(line) <= Math.Abs(result))
                    result = line;
            }
        }
        return result;
    }

    /// <summary>
    /// Rewrites texels where linear interpolation of the block-filtered texture flips sign across
    /// a stroke whose opposite sides share a channel — a flip no data after this point could ever repair.
    /// </summary>
    private static void Correct(float[] channels, float[] field, int width, int height, float range)
    {
        // Decides whether texel a must be flattened because of neighbor b, comparing their clamped
        // channels.
        static bool Blocks(float[] channels, int a, int b, float threshold, float range)
        {
            var index = a * 3;
            Span<float> x = [
                Clamp(channels[index], range),
                Clamp(channels[index + 1], range),
                Clamp(channels[index + 2], range)];
            index = b * 3;
            Span<float> y = [
                Clamp(channels[index], range),
                Clamp(channels[index + 1], range),
                Clamp(channels[index + 2], range)];
            // sort channels by disagreement, largest first
            for (var pass = 0; pass < 2; pass++)
                for (var i = 0; i < 2 - pass; i++)
                    if (MathF.Abs(y[i] - x[i]) < MathF.Abs(y[i + 1] - x[i + 1]))
                    {
                        (x[i], x[i + 1]) = (x[i + 1], x[i]);
                        (y[i], y[i + 1]) = (y[i + 1], y[i]);
                    }
            // At least two channels must change by the threshold between the texels.
            if (MathF.Abs(y[1] - x[1]) < threshold)
                return false;
            // A neighbor whose three clamped channels are equal never flags a.
            if (y[0] == y[1] && y[0] == y[2])
                return false;                       // smooth region: no shared-channel flip can happen here
            // Flags a when its least-changing channel is at least as large in magnitude as the
            // neighbor's.
            return MathF.Abs(x[2]) >= MathF.Abs(y[2]);
        }
        // Clamping to ±range makes capped Far values compare like any other out-of-range value.
        static float Clamp(float value, float range) => Math.Clamp(value, -range, range);

        var changed = new List<int>();
        for (var y = 0; y < height; y++)
            for (var x = 0; x < width; x++)
            {
                var index = y * width + x;
                // A texel is flagged if any of its up to four neighbors blocks it. Flags are
                // collected before any change, so every test sees uncorrected channels.
                if (x > 0 && Blocks(channels, index, index - 1, 1.001f, range) ||
                    x < width - 1 && Blocks(channels, index, index + 1, 1.001f, range) ||
                    y > 0 && Blocks(channels, index, index - width, 1.001f, range) ||
                    y < height - 1 && Blocks(channels, index, index + width, 1.001f, range))
                    changed.Add(index);
            }
        foreach (var index in changed)
        {
            // Flagged texels get the median in all three channels.
            var value = Median(channels[index * 3], channels[index * 3 + 1], channels[index * 3 + 2]);
            channels[index * 3] = channels[index * 3 + 1] = channels[index * 3 + 2] = value;
        }

        // Where the median's sign disagrees with the coarse field, the coarse value wins.
        for (var i = 0; i < field.Length; i++)
        {
            var coarse = field[i];
            var exact = Median(channels[i * 3], channels[i * 3 + 1], channels[i * 3 + 2]);
            // Coarse samples within 1e-3 of zero never override, since their sign is not reliable.
            if (MathF.Abs(coarse) > 1e-3f && exact < 0 != coarse < 0)
                channels[i * 3] = channels[i * 3 + 1] = channels[i * 3 + 2] = coarse;
        }
    }

    /// <param name="Distances">Coarse whole-texel field, infinite where far outside.</param>
    public sealed record Result(float[] Channels, float[] Distances, int Contours, int Corners);

    /// <summary>
    /// Owns the coarse samples and traces contours on the fine lattice. The constructor must finish
    /// sampling before Trace or Coarse is used.
    /// </summary>
    private sealed class Tracer
    {
        private readonly Func<double, double, float> _distance;
        private readonly int _margin;
        /// <summary>
        /// Coarse dimensions include the margin on both sides.
        /// </summary>
        private readonly int _coarseWidth;
        private readonly int _coarseHeight;
        /// <summary>
        /// Last fine lattice index on each axis. For example, a 268-wide coarse grid gives (268 −
        /// 1) · 4 = 1068.
        /// </summary>
        private readonly int _fineMaxX;
        private readonly int _fineMaxY;
        private readonly float[] _coarse;
        private readonly CancellationToken _cancellation;

        public Tracer(Func<double, double, float> distance, int width, int height, int margin, CancellationToken cancellationToken)
        {
            _distance = distance;
            _margin = margin;
            _cancellation = cancellationToken;
            _coarseWidth = width + 2 * margin;
            _coarseHeight = height + 2 * margin;
            _fineMaxX = (_coarseWidth - 1) * Subdivision;
            _fineMaxY = (_coarseHeight - 1) * Subdivision;
            _coarse = new float[_coarseWidth * _coarseHeight];
            // Rows are sampled in parallel, each writing only its own slots.
            Parallel.For(0, _coarseHeight, new ParallelOptions { CancellationToken = cancellationToken }, j =>
            {
                for (var i = 0; i < _coarseWidth; i++)
                    _coarse[j * _coarseWidth + i] = Lattice(i * Subdivision, j * Subdivision);
            });
        }

        /// <summary>Whole-texel distance at a texel of the output.</summary>
        public float Coarse(int x, int y) => _coarse[(y + _margin) * _coarseWidth + x + _margin];

        public float Sample(double x, double y)
        {
            // Maps NaN and infinities to Far and caps large positive values. Negative values pass
            // through.
            var value = _distance(x, y);
            return float.IsFinite(value) ? MathF.Min(value, Far) : Far;
        }

        /// <summary>
        /// Border lattice points are forced outside, so every contour stays within the lattice and
        /// closes.
        /// </summary>
        private float Lattice(int gx, int gy) =>
            gx <= 0 || gy <= 0 || gx >= _fineMaxX || gy >= _fineMaxY
                ? Far
                : Sample(gx / (double)Subdivision - _margin, gy / (double)Subdivision - _margin);

        /// <summary>Traces closed contour loops, skipping coarse cells that lie uniformly far from the contour.</summary>
        public List<List<(double X, double Y)>> Trace()
        {
            // Each row collects its segments separately, then the rows are concatenated in order.
            var rows = new List<Segment>[_coarseHeight - 1];
            Parallel.For(0, _coarseHeight - 1, new ParallelOptions { CancellationToken = _cancellation }, j =>
            {
                var segments = new List<Segment>();
                for (var i = 0; i < _coarseWidth - 1; i++)
                {
                    var leftTop = _coarse[j * _coarseWidth + i];
                    var rightTop = _coarse[j * _coarseWidth + i + 1];
                    var leftBottom = _coarse[(j + 1) * _coarseWidth + i];
                    var rightBottom = _coarse[(j + 1) * _coarseWidth + i + 1];

                    // A coarse cell is traced finely only if its corners differ in sign or any
                    // corner lies within Subdivision / 2 (2 texels) of the contour.
                    var inside = leftTop < 0;
                    if (rightTop < 0 != inside || leftBottom < 0 != inside || rightBottom < 0 != inside ||
                        MathF.Min(MathF.Min(MathF.Abs(leftTop), MathF.Abs(rightTop)), MathF.Min(MathF.Abs(leftBottom), MathF.Abs(rightBottom))) < Subdivision / 2.0f)
                        TraceCell(i, j, segments);
                }
                rows[j] = segments;
            });

            // Segments are indexed by the key of the lattice edge they start on. A later duplicate
            // replaces an earlier one.
            var byStart = new Dictionary<long, Segment>();
            foreach (var segment in rows.SelectMany(r => r))
                byStart[segment.From] = segment;

            var loops = new List<List<(double X, double Y)>>();
            var visited = new HashSet<long>();
            foreach (var start in byStart.Keys)
            {
                if (visited.Contains(start))
                    continue;
                var loop = new List<(double X, double Y)>();
                var key = start;
                var closed = false;
                // Follows To keys until the chain returns to its start. Chains that end or meet an
                // already visited key are discarded, but their keys stay visited.
                while (byStart.TryGetValue(key, out var segment) && visited.Add(key))
                {
                    // Converts the segment start from fine lattice units to texel coordinates.
                    loop.Add((segment.FromX / (double)Subdivision - _margin, segment.FromY / (double)Subdivision - _margin));
                    key = segment.To;
                    if (key == start)
                    { closed = true; break; }
                }
                if (closed && loop.Count >= 3)
                    loops.Add(loop);
            }
            return loops;
        }

        /// <summary>
        /// From and To are keys of the crossed lattice edges. FromX and FromY are the entry
        /// crossing in fine lattice units.
        /// </summary>
        private readonly record struct Segment(long From, long To, double FromX, double FromY);

        /// <summary>Contour segments of one cell of the fine lattice, by marching squares.</summary>
        private void TraceCell(int i, int j, List<Segment> output)
        {
            // The 5×5 fine samples of one coarse cell. Samples on shared boundaries are recomputed
            // by the neighboring cell.
            Span<float> dist = stackalloc float[(Subdivision + 1) * (Subdivision + 1)];
            for (var j2 = 0; j2 <= Subdivision; j2++)
                for (var i2 = 0; i2 <= Subdivision; i2++)
                    dist[j2 * (Subdivision + 1) + i2] = Lattice(i * Subdivision + i2, j * Subdivision + j2);

            // Slots 0 to 3 are the top, right, bottom and left edges of the fine square, walked
            // around the square in that order.
            var keys = new long[4];
            var px = new double[4];
            var py = new double[4];
            var kind = new int[4];

            void Edge(int slot, bool from, bool to, long key, double x, double y)
            {
                // kind is 1 where the walk enters the inside and −1 where it leaves. A shared edge
                // is walked in opposite directions by the two squares beside it, so one square's
                // exit is its neighbor's entry, which is what lets Trace chain segments by key.
                kind[slot] = from == to ? 0 : to ? 1 : -1;
                keys[slot] = key;
                px[slot] = x;
                py[slot] = y;
            }

            for (var j2 = 0; j2 < Subdivision; j2++)
                for (var i2 = 0; i2 < Subdivision; i2++)
                {
                    var gx = i * Subdivision + i2;
                    var gy = j * Subdivision + j2;
                    var leftTop = dist[j2 * (Subdivision + 1) + i2];
                    var rightTop = dist[j2 * (Subdivision + 1) + i2 + 1];
                    var rightBottom = dist[(j2 + 1) * (Subdivision + 1) + i2 + 1];
                    var leftBottom = dist[(j2 + 1) * (Subdivision + 1) + i2];

                    var inside = leftTop < 0;
                    if (rightTop < 0 == inside && rightBottom < 0 == inside && leftBottom < 0 == inside)
                        continue;

                    // each edge is keyed by axis and grid line so a cell boundary meets its neighbor
                    Edge(0, inside, rightTop < 0, Key(gx, gy, false), gx + Cross(leftTop, rightTop), gy);
                    Edge(1, rightTop < 0, rightBottom < 0, Key(gx + 1, gy, true), gx + 1, gy + Cross(rightTop, rightBottom));
                    Edge(2, rightBottom < 0, leftBottom < 0, Key(gx, gy + 1, false), gx + Cross(leftBottom, rightBottom), gy + 1);
                    Edge(3, leftBottom < 0, inside, Key(gx, gy, true), gx, gy + Cross(leftTop, leftBottom));

                    // A non-uniform square has either two crossings or four (a saddle).
                    var crossings = 0;
                    foreach (var k in kind)
                        if (k != 0)
                            crossings++;

                    if (crossings == 2)
                    {
                        var from = -1;
                        var to = -1;
                        for (var e = 0; e < 4; e++)
                        {
                            if (kind[e] == 1) from = e;
                            else if (kind[e] == -1) to = e;
                        }
                        // Each segment runs from the entry crossing to the exit crossing and
                        // starts at the entry position.
                        output.Add(new Segment(keys[from], keys[to], px[from], py[from]));
                        continue;
                    }

                    // Saddle: connect the two pairs to whichever component the average confirms.
                    var interior = leftTop + rightTop + rightBottom + leftBottom < 0;
                    // If the corner mean is negative, the centre counts as inside, and each entry
                    // joins the edge before it, cutting off the outside corners. Otherwise each
                    // entry joins the edge after it, cutting off the inside corners.
                    for (var e = 0; e < 4; e++)
                    {
                        if (kind[e] != 1)
                            continue;
                        var to = interior ? (e + 3) % 4 : (e + 1) % 4;
                        output.Add(new Segment(keys[e], keys[to], px[e], py[e]));
                    }
                }
        }

        /// <summary>Linear zero crossing between a negative and a positive sample.</summary>
        private static double Cross(float first, float second) => first / ((double)first - second);

        /// <summary>Identifies one lattice coordinate on one axis independently of float rounding.</summary>
        private long Key(int gx, int gy, bool vertical) => ((long)gy * (_fineMaxX + 1) + gx) * 2 + (vertical ? 1 : 0);
    }

    /// <summary>
    /// A colored polyline. Closed is set only for a white loop without corners.
    /// </summary>
    private sealed record Edge(double[] X, double[] Y, int Color, bool Closed);

    /// <summary>
    /// Segment Index of an edge runs from point Index to point Index + 1.
    /// </summary>
    private readonly record struct Piece(Edge Edge, int Index);
}
