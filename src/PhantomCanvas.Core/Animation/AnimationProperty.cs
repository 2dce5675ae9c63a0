/*
 * Describes animatable values on shapes. The untyped base lets callers list and read properties
 * without knowing their value type. The generic subclass wraps three delegates that decide whether
 * a property applies to a shape, read it and write it. Reads and writes check applicability first
 * and throw ArgumentException on an unsupported shape.
 */
using System;
using PhantomCanvas.Core.Nodes;

namespace PhantomCanvas.Core.Animation;

/// <summary>A single value on a single shape.</summary>
public abstract class AnimationProperty
{
    public string Id { get; }
    public string DisplayName { get; }

    /// <summary>Whether a snapshot records this property by default.</summary>
    public bool CaptureByDefault { get; }

    public abstract Type ValueType { get; }
    public abstract bool Supports(SdfNode node);
    public abstract object? Read(SdfNode node);

    protected AnimationProperty(string id, string name, bool capture)
    {
        Id = id;
        DisplayName = name;
        CaptureByDefault = capture;
    }
}

/// <summary>A typed animatable value on one shape.</summary>
public sealed class AnimationProperty<T> : AnimationProperty
{
    public override Type ValueType => typeof(T);

    private readonly Func<SdfNode, bool> _supports;
    private readonly Func<SdfNode, T> _read;
    private readonly Action<SdfNode, T> _write;

    internal AnimationProperty(
        string id, string name, bool capture,
        Func<SdfNode, bool> supports, Func<SdfNode, T> read, Action<SdfNode, T> write)
        : base(id, name, capture)
    {
        _supports = supports;
        _read = read;
        _write = write;
    }

    public override bool Supports(SdfNode node) => _supports(node);
    /// <summary>
    /// Boxes the typed result so the untyped Read works, and keeps ReadValue's throw for
    /// unsupported shapes.
    /// </summary>
    public override object? Read(SdfNode node) => ReadValue(node);

    public T ReadValue(SdfNode node)
    {
        if (!Supports(node)) throw new ArgumentException($"{Id} does not apply to this shape.");
        return _read(node);
    }

    public void WriteValue(SdfNode node, T value)
    {
        // Both checks run before the write delegate, so a value that fails IsFiniteValue leaves
        // the node unchanged.
        if (!Supports(node) || !AnimationProperties.IsFiniteValue(value))
            throw new ArgumentException($"Invalid value or shape for {Id}.");
        _write(node, value);
    }
}
