/*
 * Triangulates a polygon by ear clipping and returns indices into the input list, three per
 * triangle. Triangulate orders a working index array so the walk runs in positive-area order, then
 * tests consecutive vertex triples with Snip. It emits each ear it finds and drops the ear's
 * middle vertex. Snip calls InsideTriangle to reject ears that enclose another remaining vertex.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PhantomCanvas.Core.Common;

public static class EarClipping
{
    public static List<int> Triangulate(List<Vec2> points)
    {
        var triangles = new List<int>();
        if (points == null || points.Count < 3) return triangles;

        int n = points.Count;
        var V = new int[n];

        // Reversing a negative-area polygon lets Snip's corner test assume one winding; a
        // zero-area input is reversed too.
        if (Area(points) > 0)
        {
            for (int v = 0; v < n; v++) V[v] = v;
        }
        else
        {
            for (int v = 0; v < n; v++) V[v] = (n - 1) - v;
        }

        int nv = n;
        int count = 2 * nv;
        for (int k = 0, v = nv - 1; nv > 2;)
        {
            // Each pass without an ear spends one of 2*nv tries, so input where no ear can be
            // found returns the triangles found so far instead of looping forever.
            if (count-- <= 0) return triangles;

            int u = v;
            if (nv <= u) u = 0;
            v = u + 1;
            if (nv <= v) v = 0;
            int w = v + 1;
            if (nv <= w) w = 0;

            // For the square (0,0),(1,0),(1,1),(0,1) the first ear is 3,0,1 and the next is 1,2,3,
            // giving [3,0,1,1,2,3].
            if (Snip(points, u, v, w, nv, V))
            {
                int a = V[u], b = V[v], c = V[w];
                triangles.Add(a);
                triangles.Add(b);
                triangles.Add(c);
                k++;

                // Shifting the later entries down removes the clipped middle vertex, and V keeps
                // holding the original point indices.
                int s = v;
                for (int i = v + 1; i < nv; i++)
                {
                    V[s] = V[i];
                    s++;
                }
                nv--;
                count = 2 * nv;
            }
        }

        return triangles;
    }

    private static float Area(List<Vec2> points)
    {
        int n = points.Count;
        float a = 0.0f;
        for (int p = n - 1, q = 0; q < n; p = q++)
        {
            a += points[p].X * points[q].Y - points[q].X * points[p].Y;
        }
        return a * 0.5f;
    }

    private static bool Snip(List<Vec2> points, int u, int v, int w, int n, int[] V)
    {
        int p;
        float Ax = points[V[u]].X, Ay = points[V[u]].Y;
        float Bx = points[V[v]].X, By = points[V[v]].Y;
        float Cx = points[V[w]].X, Cy = points[V[w]].Y;

        // A cross product below float.Epsilon marks a reflex or collinear corner, which cannot be
        // clipped.
        if (float.Epsilon > (((Bx - Ax) * (Cy - Ay)) - ((By - Ay) * (Cx - Ax)))) return false;

        for (p = 0; p < n; p++)
        {
            if (p == u || p == v || p == w) continue;
            float Px = points[V[p]].X, Py = points[V[p]].Y;
            if (InsideTriangle(Ax, Ay, Bx, By, Cx, Cy, Px, Py)) return false;
        }
        return true;
    }

    private static bool InsideTriangle(float Ax, float Ay, float Bx, float By, float Cx, float Cy, float Px, float Py)
    {
        float ax = Cx - Bx, ay = Cy - By;
        float bx = Ax - Cx, by = Ay - Cy;
        float cx = Bx - Ax, cy = By - Ay;
        float apx = Px - Ax, apy = Py - Ay;
        float bpx = Px - Bx, bpy = Py - By;
        float cpx = Px - Cx, cpy = Py - Cy;

        float cCROSSap = ax * bpy - ay * bpx;
        float bCROSScp = cx * apy - cy * apx;
        float aCROSSbp = bx * cpy - by * cpx;

        // Points on an edge count as inside, so a vertex lying on the ear's border also blocks it.
        return (cCROSSap >= 0.0f) && (aCROSSbp >= 0.0f) && (bCROSScp >= 0.0f);
    }
}
