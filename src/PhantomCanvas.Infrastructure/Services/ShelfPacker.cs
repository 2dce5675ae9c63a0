/*
 * Computes top-left positions for rectangles packed in rows inside a square no wider than maxSize,
 * and reports the used width and height. Entries are placed tallest first, with ties kept in input
 * order. Entries with a zero or negative side are skipped and stay at (0,0).
 */
namespace PhantomCanvas.Infrastructure.Services;

using System.Linq;

/// <summary>Shelf-packs rectangles into a square atlas: fill each row left to right, then start a new row.</summary>
public static class ShelfPacker
{
    public static (int X, int Y)[] Pack(System.Collections.Generic.IReadOnlyList<(int W, int H)> sizes, int spacing, int maxSize, out int width, out int height)
    {
        height = width = 0;
        var positions = new (int X, int Y)[sizes.Count];
        var order = Enumerable.Range(0, sizes.Count)
            .Where(i => sizes[i].W > 0 && sizes[i].H > 0)
            .OrderByDescending(i => sizes[i].H).ThenBy(i => i).ToArray();
        if (order.Length is 0) return positions;

        int widestEntry = order.Max(i => sizes[i].W);
        if (widestEntry > maxSize || order.Max(i => sizes[i].H) > maxSize)
            throw new System.InvalidOperationException($"An entry is larger than the {maxSize}×{maxSize} limit.");

        // Padding each entry by spacing gives the starting size. For example, two 10×10 entries
        // with spacing 2 need 288, so the side doubles to 32.
        long totalArea = order.Sum(i => (long)(sizes[i].W + spacing) * (sizes[i].H + spacing));
        int side = 1;
        while (side < widestEntry || (long)side * side < totalArea) side *= 2;

        while (true)
        {
            // Doubling can overshoot a maxSize that is not a power of two, so the last attempt
            // uses maxSize itself.
            side = System.Math.Min(side, maxSize);
            int x = 0, y = 0, rowH = 0, usedW = 0;
            foreach (int i in order)
            {
                if (x > 0 && x + sizes[i].W > side) { x = 0; y += rowH + spacing; rowH = 0; }
                positions[i] = (x, y);
                x += sizes[i].W + spacing;
                rowH = System.Math.Max(rowH, sizes[i].H);
                usedW = System.Math.Max(usedW, x - spacing);
            }
            // Only the height is checked, because wrapping already keeps each row within side.
            if (y + rowH <= maxSize) { width = usedW; height = y + rowH; return positions; }
            if (side == maxSize) throw new System.InvalidOperationException($"The entries do not fit in a {maxSize}×{maxSize} sheet.");
            side *= 2;
        }
    }
}
