using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Effects;
using PhantomCanvas.Core.Nodes;
using PhantomCanvas.Core.Scene;
using PhantomCanvas.Core.Animation;

namespace PhantomCanvas.Application.Services;

/// <summary>
/// The instance methods handle files on disk. The static methods work on strings and in-memory
/// snapshots and do not touch the file system.
/// </summary>
public class PersistenceService : IPersistenceService
{
    /// <summary>
    /// SerializeProject, DeserializeProject and LoadProject all share this one settings object, so
    /// reading and writing use the same limits.
    /// </summary>
    private static readonly JsonSerializerSettings Settings = new()
    {
        // Reject cyclic or otherwise abusively deep input before it reaches the
        // object model instead of relying on stack exhaustion.
        MaxDepth = 64,
        // Project data contains polymorphic shapes/effects. The schema has a
        // fixed type discriminator; .NET type names are never read.
        TypeNameHandling = TypeNameHandling.None
    };
    /// <summary>
    /// The cap is 64 × 1024 × 1024 = 67,108,864 bytes. Saving compares it with the UTF-8 byte count
    /// and loading compares it with the file length. Both tests use a strict greater-than, so a
    /// payload of exactly this size is accepted.
    /// </summary>
    internal const long MaximumProjectBytes = 64L * 1024 * 1024;

    /// <summary>
    /// This is the root of the JSON shape. Required.Always makes Json.NET reject a file where
    /// SchemaVersion, CanvasSize or Layers is missing or null. Name, Background, Timeline and
    /// Camera fall back to the initializer values when omitted.
    /// </summary>
    private class ProjectDto
    {
        /// <summary>
        /// FromDocument never sets this property, so every saved file is written with this default
        /// version.
        /// </summary>
        [JsonProperty(Required = Required.Always)] public string SchemaVersion { get; set; } = "1.5";
        public string Name { get; set; } = "Untitled";
        [JsonProperty(Required = Required.Always)] public Vec2Dto CanvasSize { get; set; } = new() { X = 1920, Y = 1080 };
        public ColorDto Background { get; set; } = ColorDto.From(new ColorRgba(64,64,64,255));
        [JsonProperty(Required = Required.Always)] public List<LayerDto> Layers { get; set; } = new();
        public TimelineDto Timeline { get; set; } = new();
        public CameraDto Camera { get; set; } = new();

        public void Validate()
        {
            // The version must be an exact string match, so "1.50" or "2.0" is rejected.
            if (SchemaVersion is not ("1.0" or "1.1" or "1.2" or "1.3" or "1.4" or "1.5"))
                throw new InvalidDataException($"Project version '{SchemaVersion}' is not supported. Open it with a compatible version of Phantom Canvas.");
            // NaN passes these `<= 0` tests, because every comparison with NaN is false. Such a
            // value is caught by the finite-number scan at the end of this method.
            if (CanvasSize == null || CanvasSize.X <= 0 || CanvasSize.Y <= 0 || Background == null || Layers == null)
                throw new InvalidDataException("The project must contain a valid canvas, background, and layer list.");
            if (Camera == null || Camera.Position == null || Camera.Size == null || Camera.Size.X <= 0 || Camera.Size.Y <= 0 || Camera.Zoom <= 0)
                throw new InvalidDataException("The project camera must have positive dimensions and zoom.");
            if (Timeline == null || Timeline.Duration <= 0 || Timeline.Tracks == null)
                throw new InvalidDataException("The timeline must have a positive duration and a track list.");

            // One set covers both layers and nodes in every layer, so a shape may not reuse a
            // layer's id either.
            var ids = new HashSet<Guid>();
            // Walks the tree recursively. Top-level nodes of a layer are at depth 0, and each
            // group adds 1 for its children.
            void ValidateNodes(List<NodeDto> nodes, int depth)
            {
                foreach (var node in nodes)
                {
                    // Enum.IsDefined rejects a stored integer that matches no BlendMode member,
                    // even though the cast itself would succeed.
                    if (node == null || node.Position == null || node.FillColor == null || node.StrokeColor == null ||
                        !Enum.IsDefined((BlendMode)node.BlendMode))
                        throw new InvalidDataException("The project contains an invalid shape.");
                    if (node.Id == Guid.Empty) node.Id = Guid.NewGuid();
                    if (!ids.Add(node.Id)) throw new InvalidDataException("The project contains duplicate identifiers.");
                    // `&&` binds tighter than `||`, so each clause reads "the list is present and
                    // contains a null entry". A missing list passes here.
                    if (node.Points is not null && node.Points.Any(point => point is null) ||
                        node.Vertices is not null && node.Vertices.Any(vertex => vertex is null) ||
                        node.Segments is not null && node.Segments.Any(segment => segment is null || segment.A is null || segment.B is null))
                        throw new InvalidDataException("The project contains invalid shape points.");
                    // The discriminator is compared as an exact, case-sensitive string.
                    if (node.Type == nameof(GroupNode))
                    {
                        if (node.Children == null) throw new InvalidDataException("The project contains a group without a child list.");
                        // A missing Outline passes, because the pattern fails on null. A NaN
                        // outline is left to the finite-number scan.
                        if (node.Outline is < 0f) throw new InvalidDataException("Group outline width cannot be negative.");
                        // The test runs before recursing. A group at depth d is allowed only while
                        // d < GroupNode.MaxNestingDepth, so a top-level group is at depth 0 and
                        // each nested group needs one more level of headroom.
                        if (depth >= GroupNode.MaxNestingDepth)
                            throw new InvalidDataException("Groups can be nested at most 7 levels deep.");
                        ValidateNodes(node.Children, depth + 1);
                    }
                    else if (node.Children != null)
                        throw new InvalidDataException("Only groups can contain child shapes.");
                }
            }
            // Layers are checked before nodes are converted, so a null layer or a null node or
            // effect list is reported instead of raising a NullReferenceException inside ToCore.
            foreach (var layerDto in Layers)
            {
                if (layerDto == null || layerDto.Translation == null || layerDto.Nodes == null ||
                    layerDto.Effects == null || !Enum.IsDefined((LayerBlendMode)layerDto.BlendMode))
                    throw new InvalidDataException("The project contains an invalid layer.");
                // As with nodes, an empty layer id is replaced before it is added to the shared
                // set.
                if (layerDto.Id == Guid.Empty) layerDto.Id = Guid.NewGuid();
                if (!ids.Add(layerDto.Id)) throw new InvalidDataException("The project contains duplicate identifiers.");
                // The structural walk runs first, so missing fields and bad nesting are reported
                // with their own messages before ToCore applies its defaults.
                ValidateNodes(layerDto.Nodes, 0);
                // Convert all shapes before freezing layer state so an invalid nested
                // type cannot partially mutate the current document.
                foreach (var nodeDto in layerDto.Nodes) nodeDto.ToCore();
                // Converting each effect here raises the errors for an unknown effect Type, a bad
                // enum name, a ripple count out of range or a bad texture scale. The effect object
                // built by ToCore is thrown away.
                foreach (var effectDto in layerDto.Effects)
                {
                    if (effectDto == null) throw new InvalidDataException("The project contains an invalid effect.");
                    effectDto.ToCore();
                }
            }
            // Each track must name a target property and hold keyframes with a value, a time of
            // zero or more, and a defined EasingType.
            foreach (var track in Timeline.Tracks)
            {
                // `k.Value == null` catches a C# null. A JSON null literal is already refused by
                // Required.Always during deserialization.
                if (track == null || string.IsNullOrWhiteSpace(track.TargetProperty) || track.Keyframes == null ||
                    track.Keyframes.Any(k => k == null || k.Value == null || k.Time < 0 ||
                        !Enum.IsDefined((EasingType)k.Easing)))
                    throw new InvalidDataException("The project contains an invalid animation track.");
                track.ToCore(); // validates the value type and numeric payload
            }

            // Values converted explicitly above are validated there; catch any
            // additional numeric settings already materialized by Newtonsoft
            // without rejecting otherwise valid project text.
            foreach (var number in JObject.FromObject(this).Descendants().OfType<JValue>())
            {
                // JObject.FromObject re-serializes the whole DTO tree, including keyframe JTokens
                // and nullable effect fields. A float or double that is NaN or infinite anywhere
                // then fails. For example, a canvas width of NaN gets past the positive-size test
                // above but is rejected here.
                if (number.Value is float f && !float.IsFinite(f) ||
                    number.Value is double d && !double.IsFinite(d))
                    throw new InvalidDataException("Project coordinates and settings must be finite numbers.");
            }
        }

        /// <summary>
        /// Builds a DTO from a live document for saving or snapshotting. SchemaVersion is left at
        /// its default. Layers are appended to the initializer's empty list, in document order.
        /// </summary>
        public static ProjectDto FromDocument(Document doc)
        {
            var dto = new ProjectDto
            {
                Name = doc.Name, CanvasSize = Vec2Dto.From(doc.CanvasSize),
                Background = ColorDto.From(doc.BackgroundColor),
                Timeline = TimelineDto.From(doc.Timeline),
                Camera = CameraDto.From(doc.RenderCamera)
            };
            foreach (var l in doc.Layers) dto.Layers.Add(LayerDto.From(l));
            return dto;
        }

        /// <summary>
        /// Assumes Validate has already run: CanvasSize, Background and Layers are used without
        /// null checks. Timeline and Camera get `?.` fallbacks.
        /// </summary>
        public Document ToDocument()
        {
            var doc = new Document { Name = Name };
            doc.CanvasSize = CanvasSize.ToCore();
            doc.BackgroundColor = Background.ToCore();
            doc.Timeline = Timeline?.ToCore() ?? new Timeline();
            doc.RenderCamera = Camera?.ToCore() ?? new Camera();
            // Clearing first makes the result hold only the layers read from the DTO, whatever the
            // new Document started with.
            doc.Layers.Clear();
            foreach (var ld in Layers)
            {
                doc.Layers.Add(ld.ToCore());
            }
            // A file with an empty layer list still produces a document with one layer, named
            // "Layer 1".
            if (doc.Layers.Count == 0) doc.AddLayer("Layer 1");
            return doc;
        }
    }
    /// <summary>
    /// When the JSON omits a field, these initializer values apply: position (0,0), size 800×600
    /// and zoom 1. Validate then requires the size and zoom to be positive.
    /// </summary>
    private class CameraDto
    {
        public Vec2Dto Position { get; set; } = new();
        public Vec2Dto Size { get; set; } = new() { X = 800, Y = 600 };
        public float Zoom { get; set; } = 1f;
        public static CameraDto From(Camera c) => new() { Position = Vec2Dto.From(c.Position), Size = Vec2Dto.From(c.Size), Zoom = c.Zoom };
        public Camera ToCore() => new() { Position = Position.ToCore(), Size = Size.ToCore(), Zoom = Zoom };
    }
    /// <summary>
    /// When omitted, Duration is 10 and Loop is true. Validate rejects a duration of zero or less
    /// and a null track list.
    /// </summary>
    private class TimelineDto
    {
        public float Duration { get; set; } = 10f;
        public bool Loop { get; set; } = true;
        public List<TrackDto> Tracks { get; set; } = new();

        public static TimelineDto From(Timeline t)
        {
            var dto = new TimelineDto { Duration = t.Duration, Loop = t.Loop };
            foreach (var track in t.Tracks) dto.Tracks.Add(TrackDto.From(track));
            return dto;
        }

        /// <summary>
        /// TrackDto.ToCore either returns a track or throws, so each DTO track either appears in
        /// the result or stops the conversion.
        /// </summary>
        public Timeline ToCore()
        {
            var t = new Timeline { Duration = Duration, Loop = Loop };
            foreach (var tdto in Tracks)
            {
                var track = tdto.ToCore();
                if (track is not null) t.Tracks.Add(track);
            }
            return t;
        }
    }
    /// <summary>
    /// ValueType is the discriminator, with one of "Float", "Vec2" or "Color". It selects the
    /// keyframe converter, because the JSON value alone does not say which type it is.
    /// </summary>
    private class TrackDto
    {
        public Guid TargetNodeId { get; set; }
        public string TargetProperty { get; set; } = "";
        public string ValueType { get; set; } = "";
        public List<KeyframeDto> Keyframes { get; set; } = new();

        /// <summary>
        /// Picks the discriminator from the runtime generic type. Any other AnimationTrack subtype
        /// throws, which makes FromDocument, and therefore saving or snapshotting, fail.
        /// </summary>
        public static TrackDto From(AnimationTrack track)
        {
            var dto = new TrackDto { TargetNodeId = track.TargetNodeId, TargetProperty = track.TargetProperty };
            if (track is AnimationTrack<float> ft)
            {
                dto.ValueType = "Float";
                foreach (var k in ft.Keyframes) dto.Keyframes.Add(KeyframeDto.From(k));
            }
            else if (track is AnimationTrack<Vec2> vt)
            {
                dto.ValueType = "Vec2";
                foreach (var k in vt.Keyframes) dto.Keyframes.Add(KeyframeDto.From(k));
            }
            else if (track is AnimationTrack<ColorRgba> ct)
            {
                dto.ValueType = "Color";
                foreach (var k in ct.Keyframes) dto.Keyframes.Add(KeyframeDto.From(k));
            }
            else throw new InvalidDataException($"Animation track type '{track.GetType().Name}' is not supported.");
            return dto;
        }

        /// <summary>
        /// Converts every keyframe with the matching converter, then sorts by Time, so a file may
        /// list keyframes in any order. For example, times 2, 0, 1 become 0, 1, 2. List.Sort is not
        /// stable, so keyframes with equal times may swap places.
        /// </summary>
        public AnimationTrack ToCore()
        {
            switch (ValueType)
            {
                case "Float":
                    var ft = new AnimationTrack<float> { TargetNodeId = TargetNodeId, TargetProperty = TargetProperty };
                    foreach (var k in Keyframes) ft.Keyframes.Add(k.ToCoreFloat());
                    ft.Keyframes.Sort((a, b) => a.Time.CompareTo(b.Time));
                    return ft;
                case "Vec2":
                    var vt = new AnimationTrack<Vec2> { TargetNodeId = TargetNodeId, TargetProperty = TargetProperty };
                    foreach (var k in Keyframes) vt.Keyframes.Add(k.ToCoreVec2());
                    vt.Keyframes.Sort((a, b) => a.Time.CompareTo(b.Time));
                    return vt;
                case "Color":
                    var ct = new AnimationTrack<ColorRgba> { TargetNodeId = TargetNodeId, TargetProperty = TargetProperty };
                    foreach (var k in Keyframes) ct.Keyframes.Add(k.ToCoreColor());
                    ct.Keyframes.Sort((a, b) => a.Time.CompareTo(b.Time));
                    return ct;
                default: throw new InvalidDataException($"Animation value type '{ValueType}' is not supported.");
            }
        }
    }
    /// <summary>
    /// Time and Easing are plain numbers. Validate checks that Time is not negative and that Easing
    /// is a defined member.
    /// </summary>
    private class KeyframeDto
    {
        public float Time { get; set; }
        public int Easing { get; set; }
        // Preserve the exact JSON value until the target property supplies its
        // type. JTokenType.Null is a non-null C# object, so this is not `object`.
        [JsonProperty(Required = Required.Always)] public JToken Value { get; set; } = JValue.CreateNull();

        /// <summary>
        /// Switches on the boxed runtime value. A float becomes a JSON number, and Vec2 and
        /// ColorRgba become nested objects in the same shape as Vec2Dto and ColorDto. Any other T
        /// throws.
        /// </summary>
        public static KeyframeDto From<T>(Keyframe<T> k) => new()
        {
            Time = k.Time, Easing = (int)k.Easing,
            Value = k.Value switch
            {
                float f => new JValue(f),
                Vec2 v => JObject.FromObject(Vec2Dto.From(v)),
                ColorRgba c => JObject.FromObject(ColorDto.From(c)),
                _ => throw new InvalidDataException($"Keyframe value type '{typeof(T).Name}' is not supported.")
            }
        };

        /// <summary>
        /// JSON integers are accepted, so 3 becomes 3f. Strings and objects are rejected. A double
        /// outside float range converts to infinity and fails the IsFinite test.
        /// </summary>
        public Keyframe<float> ToCoreFloat()
        {
            if (Value.Type is not (JTokenType.Float or JTokenType.Integer) || !float.IsFinite(Value.Value<float>()))
                throw new InvalidDataException("A numeric keyframe must contain a finite number.");
            return new Keyframe<float> { Time = Time, Easing = (EasingType)Easing, Value = Value.Value<float>() };
        }

        /// <summary>
        /// The value must be a JSON object. Missing X or Y read as 0, because ToObject fills a
        /// default Vec2Dto. A non-finite component is caught by Validate's number scan rather than
        /// here.
        /// </summary>
        public Keyframe<Vec2> ToCoreVec2()
        {
            Vec2 value = default;
            if (Value is JObject obj)
                value = obj.ToObject<Vec2Dto>()?.ToCore() ?? throw new InvalidDataException("Invalid vector keyframe.");
            else throw new InvalidDataException("Invalid vector keyframe.");
            return new Keyframe<Vec2> { Time = Time, Easing = (EasingType)Easing, Value = value };
        }

        /// <summary>
        /// The starting value is always overwritten or the method throws; the value must be a JSON
        /// object in ColorDto shape.
        /// </summary>
        public Keyframe<ColorRgba> ToCoreColor()
        {
            ColorRgba value = new ColorRgba(0, 0, 0, 255);
            if (Value is JObject obj)
                value = obj.ToObject<ColorDto>()?.ToCore() ?? throw new InvalidDataException("Invalid color keyframe.");
            else throw new InvalidDataException("Invalid color keyframe.");
            return new Keyframe<ColorRgba> { Time = Time, Easing = (EasingType)Easing, Value = value };
        }
    }
    /// <summary>
    /// Visible and Locked read as false when omitted. Translation is the JSON name for
    /// Layer.Transform.
    /// </summary>
    private class LayerDto
    {
        public Guid Id { get; set; }
        public string Name { get; set; } = "Layer";
        public bool Visible { get; set; }
        public bool Locked { get; set; }
        public Vec2Dto Translation { get; set; } = new();
        public float Rotation { get; set; }
        public int BlendMode { get; set; }
        public List<NodeDto> Nodes { get; set; } = new();
        public List<EffectDto> Effects { get; set; } = new();

        public static LayerDto From(Layer layer)
        {
            var dto = new LayerDto { Id = layer.Id, Name = layer.Name, Visible = layer.Visible, Locked = layer.Locked, Translation = Vec2Dto.From(layer.Transform), Rotation = layer.Rotation, BlendMode = (int)layer.BlendMode };
            foreach (var node in layer.Nodes) dto.Nodes.Add(NodeDto.From(node));
            foreach (var effect in layer.Effects) dto.Effects.Add(EffectDto.From(effect));
            return dto;
        }

        /// <summary>
        /// Nodes are added through Layer.AddNode in file order. Effects keep their file order as
        /// well.
        /// </summary>
        public Layer ToCore()
        {
            var layer = new Layer { Id = Id, Name = Name, Visible = Visible, Locked = Locked, Transform = Translation.ToCore(), Rotation = Rotation, BlendMode = (LayerBlendMode)BlendMode };
            foreach (var ndto in Nodes)
            {
                layer.AddNode(ndto.ToCore());
            }
            if (Effects is not null)
            {
                foreach (var effectDto in Effects)
                {
                    var effect = effectDto.ToCore();
                    if (effect is not null) layer.Effects.Add(effect);
                }
            }
            return layer;
        }
    }
    /// <summary>
    /// A single flat bag of nullable fields serves every effect type. Each type reads only its own
    /// subset and uses its built-in default for any null. Color and SecondColor change meaning by
    /// type: start and end colors for gradients, highlight and shadow for bevel. Size doubles as
    /// NoiseEffect's GrainSize.
    /// </summary>
    private class EffectDto
    {
        public string Type { get; set; } = string.Empty;
        public bool Enabled { get; set; } = true;
        public Vec2Dto? Offset { get; set; }
        public float? Softness { get; set; }
        public float? Opacity { get; set; }
        public float? Width { get; set; }
        public float? Intensity { get; set; }
        public ColorDto? Color { get; set; }
        public string? Position { get; set; }
        public float? Angle { get; set; }
        public float? Size { get; set; }
        public ColorDto? SecondColor { get; set; }
        public string? Style { get; set; }
        public float? Distance { get; set; }
        public float? Length { get; set; }
        public float? Fade { get; set; }
        public int? Count { get; set; }
        public float? Spacing { get; set; }
        public float? Amount { get; set; }
        public int? Seed { get; set; }
        public float? Scale { get; set; }
        public string? Fit { get; set; }
        public string? Blend { get; set; }
        public string? ImageName { get; set; }
        public TextureDto? Image { get; set; }

        /// <summary>
        /// Type is the runtime class name, matched against nameof in ToCore, so renaming an effect
        /// class changes the stored format. An effect class missing from this switch is written
        /// with only Type and Enabled. Enum values are written as member names through ToString.
        /// </summary>
        public static EffectDto From(LayerEffect e)
        {
            var dto = new EffectDto { Type = e.GetType().Name, Enabled = e.Enabled };
            switch (e) {
                case DropShadowEffect s:
                    dto.Offset = Vec2Dto.From(s.Offset); dto.Softness = s.Softness; dto.Opacity = s.Opacity; dto.Color = ColorDto.From(s.Color); break;
                case OuterGlowEffect g:
                    dto.Width = g.Width; dto.Intensity = g.Intensity; dto.Color = ColorDto.From(g.Color); break;
                case InnerGlowEffect g:
                    dto.Width = g.Width; dto.Intensity = g.Intensity; dto.Color = ColorDto.From(g.Color); break;
                case InnerShadowEffect s:
                    dto.Offset = Vec2Dto.From(s.Offset); dto.Softness = s.Softness; dto.Opacity = s.Opacity; dto.Color = ColorDto.From(s.Color); break;
                case StrokeEffect s:
                    dto.Width = s.Width; dto.Position = s.Position.ToString(); dto.Opacity = s.Opacity; dto.Color = ColorDto.From(s.Color); break;
                case ColorOverlayEffect c:
                    dto.Opacity = c.Opacity; dto.Color = ColorDto.From(c.Color); break;
                case GradientOverlayEffect g:
                    dto.Style = g.Style.ToString(); dto.Angle = g.Angle; dto.Opacity = g.Opacity;
                    dto.Color = ColorDto.From(g.StartColor); dto.SecondColor = ColorDto.From(g.EndColor); break;
                case BevelEmbossEffect b:
                    dto.Size = b.Size; dto.Angle = b.Angle; dto.Opacity = b.Opacity;
                    dto.Color = ColorDto.From(b.HighlightColor); dto.SecondColor = ColorDto.From(b.ShadowColor); break;
                case SatinEffect s:
                    dto.Distance = s.Distance; dto.Angle = s.Angle; dto.Softness = s.Softness; dto.Opacity = s.Opacity; dto.Color = ColorDto.From(s.Color); break;
                case LongShadowEffect s:
                    dto.Length = s.Length; dto.Angle = s.Angle; dto.Opacity = s.Opacity; dto.Fade = s.Fade; dto.Color = ColorDto.From(s.Color); break;
                case RippleEffect r:
                    dto.Count = r.Count; dto.Spacing = r.Spacing; dto.Width = r.Width; dto.Opacity = r.Opacity; dto.Fade = r.Fade;
                    dto.Color = ColorDto.From(r.Color); break;
                case ImageTextureEffect t:
                    dto.Opacity = t.Opacity; dto.Scale = t.Scale; dto.Offset = Vec2Dto.From(t.Offset);
                    dto.Fit = t.Fit.ToString(); dto.Blend = t.Blend.ToString(); dto.ImageName = t.ImageName; dto.Image = t.Image is null ? null : TextureDto.From(t.Image);
                    break;
                case NoiseEffect n:
                    dto.Amount = n.Amount; dto.Size = n.GrainSize; dto.Seed = n.Seed; break;
            }
            return dto;
        }

        public LayerEffect? ToCore()
        {
            // For Stroke position and Gradient style: null picks the default, and otherwise the
            // text must parse, be a defined member and not start with a digit. An empty string
            // makes TryParse fail, so `[0]` is never read on it. Ripple Count must be in 0–64
            // inclusive, so 65 throws and a missing count becomes 3. Texture Scale must be
            // positive and finite, so NaN fails `s > 0` and throws, and a missing scale becomes 1.
            LayerEffect? effect = Type switch
            {
                nameof(DropShadowEffect) => new DropShadowEffect { Offset = Offset?.ToCore() ?? new Vec2(2,2), Softness = Softness ?? 4, Opacity = Opacity ?? 0.75f, Color = (Color ?? ColorDto.From(new ColorRgba(0, 0, 0, 255))).ToCore() },
                nameof(OuterGlowEffect) => new OuterGlowEffect { Width = Width ?? 8, Intensity = Intensity ?? 0.8f, Color = (Color ?? ColorDto.From(new ColorRgba(255, 215, 0, 255))).ToCore() },
                nameof(InnerGlowEffect) => new InnerGlowEffect { Width = Width ?? 6, Intensity = Intensity ?? 0.7f, Color = (Color ?? ColorDto.From(new ColorRgba(255, 215, 0, 255))).ToCore() },
                nameof(InnerShadowEffect) => new InnerShadowEffect { Offset = Offset?.ToCore() ?? new Vec2(1,1), Softness = Softness ?? 3, Opacity = Opacity ?? 0.6f, Color = (Color ?? ColorDto.From(new ColorRgba(0, 0, 0, 255))).ToCore() },
                nameof(StrokeEffect) => new StrokeEffect { Width = Width ?? 3,
                    Position = Position is null ? StrokePosition.Outside
                        : Enum.TryParse(Position, out StrokePosition position) && Enum.IsDefined(position) && !char.IsDigit(Position[0]) ? position
                        : throw new InvalidDataException($"Stroke position '{Position}' is not supported."),
                    Opacity = Opacity ?? 1f, Color = (Color ?? ColorDto.From(new ColorRgba(0, 0, 0, 255))).ToCore() },
                nameof(ColorOverlayEffect) => new ColorOverlayEffect { Opacity = Opacity ?? 1, Color = (Color ?? ColorDto.From(new ColorRgba(220, 40, 40, 255))).ToCore() },
                nameof(GradientOverlayEffect) => new GradientOverlayEffect {
                    Style = Style is null ? GradientStyle.Linear
                        : Enum.TryParse(Style, out GradientStyle style) && Enum.IsDefined(style) && !char.IsDigit(Style[0]) ? style
                        : throw new InvalidDataException($"Gradient style '{Style}' is not supported."),
                    Angle = Angle ?? 90, Opacity = Opacity ?? 1, StartColor = (Color ?? ColorDto.From(new ColorRgba(255, 255, 255, 255))).ToCore(), EndColor = (SecondColor ?? ColorDto.From(new ColorRgba(0, 0, 0, 255))).ToCore() },
                nameof(BevelEmbossEffect) => new BevelEmbossEffect { Size = Size ?? 6, Angle = Angle ?? 225, Opacity = Opacity ?? 0.75f, HighlightColor = (Color ?? ColorDto.From(new ColorRgba(255, 255, 255, 255))).ToCore(), ShadowColor = (SecondColor ?? ColorDto.From(new ColorRgba(0, 0, 0, 255))).ToCore() },
                nameof(SatinEffect) => new SatinEffect { Distance = Distance ?? 8, Angle = Angle ?? 45, Softness = Softness ?? 6, Opacity = Opacity ?? 0.5f, Color = (Color ?? ColorDto.From(new ColorRgba(0, 0, 0, 255))).ToCore() },
                nameof(LongShadowEffect) => new LongShadowEffect { Length = Length ?? 60, Angle = Angle ?? 45, Opacity = Opacity ?? 0.35f, Fade = Fade ?? 0f, Color = (Color ?? ColorDto.From(new ColorRgba(0, 0, 0, 255))).ToCore() },
                nameof(RippleEffect) => new RippleEffect {
                    Count = Count is int c && (c < 0 || c > 64) ? throw new InvalidDataException($"Ripple count {c} is out of range (0-64).") : Count ?? 3,
                    Spacing = Spacing ?? 6, Width = Width ?? 1.5f, Opacity = Opacity ?? 0.8f, Fade = Fade ?? 0.5f,
                    Color = (Color ?? ColorDto.From(new ColorRgba(0, 160, 255, 255))).ToCore() },
                nameof(ImageTextureEffect) => new ImageTextureEffect {
                    Opacity = Opacity ?? 1, Scale = Scale is float s ? (s > 0 && s < float.PositiveInfinity ? s : throw new InvalidDataException($"Texture scale {Scale} must be positive.")) : 1,
                    Offset = Offset?.ToCore() ?? new Vec2(0, 0),
                    Fit = ParseName(Fit, TextureFit.Stretch, "Texture fit"), Blend = ParseName(Blend, TextureBlend.Normal, "Texture blend"),
                    ImageName = ImageName ?? string.Empty, Image = Image?.ToCore() },
                nameof(NoiseEffect) => new NoiseEffect { Amount = Amount ?? 0.15f, GrainSize = Size ?? 1, Seed = Seed ?? 1 },
                _ => throw new InvalidDataException($"Effect type '{Type}' is not supported.")
            };
            // Enabled is applied after construction, so the object initializers above do not need
            // to set it.
            if (effect is not null) effect.Enabled = Enabled;
            return effect;
        }
    }

    /// <summary>
    /// The Format string read from the file goes straight to TextureCodec.Decode. A missing Data
    /// value is passed on as an empty string.
    /// </summary>
    private class TextureDto
    {
        // Project images are stored as deflate-compressed ARGB32 pixel data.
        public string Format { get; set; } = TextureCodec.Format;
        public int Width { get; set; }
        public int Height { get; set; }
        public string Data { get; set; } = string.Empty;

        public static TextureDto From(ImageTexture image) => new()
        {
            Width = image.Width, Height = image.Height, Data = TextureCodec.Encode(image)
        };

        public ImageTexture ToCore() => TextureCodec.Decode(Format, Width, Height, Data ?? string.Empty);
    }

    /// <summary>
    /// Null returns the fallback. Empty text, or text starting with a digit or '-', is refused
    /// before parsing. This overload of TryParse is case-sensitive, so "stretch" fails where the
    /// member name is "Stretch". A comma list such as "A,B" can parse to a combined value, but
    /// IsDefined then rejects it unless a member has that exact value.
    /// </summary>
    private static T ParseName<T>(string value, T fallback, string what) where T : struct, Enum
    {
        // Text formats can be attacker-supplied. Enum.TryParse accepts numeric
        // enum syntax, which could route an arbitrary integer into blend
        // logic as a "supported" value. Accept only stable enum member names.
        if (value is null) return fallback;
        if (value.Length == 0 || char.IsDigit(value[0]) || value[0] == '-' ||
            !Enum.TryParse(value, out T result) || !Enum.IsDefined(result))
            throw new InvalidDataException($"{what} '{value}' is not supported.");
        return result;
    }

    /// <summary>
    /// Like EffectDto, a single flat bag of nullable shape fields. Type selects which fields ToCore
    /// reads, and Children is used only by groups.
    /// </summary>
    private class NodeDto
    {
        public Guid Id { get; set; }
        public string Type { get; set; } = string.Empty;
        public string Name { get; set; } = string.Empty;
        public bool Visible { get; set; }
        public bool Locked { get; set; }
        public Vec2Dto Position { get; set; } = new();
        public float Rotation { get; set; }
        public float? Scale { get; set; }
        public int BlendMode { get; set; }
        public float Smoothing { get; set; }
        public float CarveOffset { get; set; }
        public ColorDto FillColor { get; set; } = ColorDto.From(ColorRgba.White);
        public ColorDto StrokeColor { get; set; } = ColorDto.From(ColorRgba.Black);
        public bool StrokeEnabled { get; set; }
        public float? Radius { get; set; }
        public Vec2Dto? Size { get; set; }
        public Vec2Dto? Radii { get; set; }
        public float? OuterRadius { get; set; }
        public float? InnerRadius { get; set; }
        public float? Thickness { get; set; }
        public List<SegmentDto>? Segments { get; set; }
        public List<Vec2Dto>? Points { get; set; }
        public List<Vec2Dto>? Vertices { get; set; }
        public int? Sides { get; set; }
        public string? Text { get; set; }
        public float? FontSize { get; set; }
        public float? LetterSpacing { get; set; }
        public string? FontName { get; set; }
        public bool? FillEnabled { get; set; }
        public List<NodeDto>? Children { get; set; }
        public float? Offset { get; set; }
        public float? Outline { get; set; }

        /// <summary>
        /// Copies the fields shared by all shapes first, then the ones for the matched shape type.
        /// Groups recurse through Select(From), so nested children are copied depth-first. Any
        /// other SdfNode type throws.
        /// </summary>
        public static NodeDto From(SdfNode n)
        {
            var dto = new NodeDto
            {
                Id = n.Id, Name = n.Name, Visible = n.Visible, Locked = n.Locked,
                Position = Vec2Dto.From(n.Position), Rotation = n.Rotation, Scale = n.Scale, BlendMode = (int)n.BlendMode,
                Smoothing = n.Smoothing, CarveOffset = n.CarveOffset, FillColor = ColorDto.From(n.FillColor),
                StrokeColor = ColorDto.From(n.StrokeColor), StrokeEnabled = n.StrokeEnabled
            };
            switch(n){
                case GroupNode g:
                    dto.Type = nameof(GroupNode);
                    dto.Children = g.Children.Select(From).ToList();
                    dto.Offset = g.Offset; dto.Outline = g.Outline;
                    break;
                case CircleNode b:
                    dto.Type = nameof(CircleNode); dto.Radius = b.Radius; break;
                case RectNode r:
                    dto.Type = nameof(RectNode); dto.Size = Vec2Dto.From(r.Size); dto.Radius = r.CornerRadius; break;
                case EllipseNode e:
                    dto.Type = nameof(EllipseNode); dto.Radii = Vec2Dto.From(e.Radii); break;
                case CapsuleNode c:
                    dto.Type = nameof(CapsuleNode); dto.Size = Vec2Dto.From(c.Size); break;
                case AnnulusNode a:
                    dto.Type = nameof(AnnulusNode); dto.OuterRadius = a.OuterRadius; dto.InnerRadius = a.InnerRadius; break;
                case RegularPolygonNode p:
                    dto.Type = nameof(RegularPolygonNode); dto.Radius = p.Radius; dto.Sides = p.Sides; break;
                case SdfTextNode t:
                    dto.Type = nameof(SdfTextNode); dto.Text = t.Text; dto.FontSize = t.FontSize; dto.LetterSpacing = t.LetterSpacing;
                    dto.FontName = t.FontName; dto.FillEnabled = t.FillEnabled; break;
                case StrokeNode s:
                    dto.Type = nameof(StrokeNode); dto.Thickness = s.Thickness;
                    var seg = new List<SegmentDto>();
                    foreach(var x in s.Segments) seg.Add(new SegmentDto { A = Vec2Dto.From(x.A), B = Vec2Dto.From(x.B) });
                    dto.Segments = seg; break;
                case PolyCurveNode pc:
                    dto.Type = nameof(PolyCurveNode);
                    dto.Points = new List<Vec2Dto>();
                    foreach(var p in pc.Points) dto.Points.Add(Vec2Dto.From(p));
                    break;
                case PolyNode pe:
                    dto.Type = nameof(PolyNode);
                    dto.Vertices = new List<Vec2Dto>();
                    foreach(var v in pe.Vertices) dto.Vertices.Add(Vec2Dto.From(v));
                    break;
                case BezierNode b:
                    dto.Type = nameof(BezierNode); dto.Thickness = b.Thickness;
                    dto.Points = new List<Vec2Dto>();
                    foreach(var p in b.Points) dto.Points.Add(Vec2Dto.From(p));
                    break;
                default: throw new InvalidDataException($"Shape type '{n.GetType().Name}' is not supported.");
            }
            return dto;
        }

        /// <summary>
        /// Builds the concrete node with its shape fields, falling back to defaults when they are
        /// missing: radius 0, 3 sides, or "Text" at size 50. The shared properties are then set on
        /// every node. A missing Scale becomes 1 and an empty Name stays empty.
        /// </summary>
        public SdfNode ToCore()
        {
            SdfNode n;
            switch (Type)
            {
                case nameof(CircleNode): n = new CircleNode { Id = Id, Radius = Radius ?? 0 }; break;
                case nameof(RectNode): n = new RectNode { Id = Id, Size = Size?.ToCore() ?? new Vec2(0, 0), CornerRadius = Radius ?? 0 }; break;
                case nameof(EllipseNode): n = new EllipseNode { Id = Id, Radii = Radii?.ToCore() ?? new Vec2(0, 0) }; break;
                case nameof(CapsuleNode): n = new CapsuleNode { Id = Id, Size = Size?.ToCore() ?? new Vec2(0, 0) }; break;
                case nameof(AnnulusNode): n = new AnnulusNode { Id = Id, OuterRadius = OuterRadius ?? 0, InnerRadius = InnerRadius ?? 0 }; break;
                case nameof(RegularPolygonNode): n = new RegularPolygonNode { Id = Id, Radius = Radius ?? 0, Sides = Sides ?? 3 }; break;
                case nameof(SdfTextNode): n = new SdfTextNode { Id = Id, Text = Text ?? "Text", FontSize = FontSize ?? 50, LetterSpacing = LetterSpacing ?? 5, FontName = FontName ?? "Arial", FillEnabled = FillEnabled ?? true }; break;
                case nameof(StrokeNode): n = CreateStrokeNode(); break;
                case nameof(PolyCurveNode): n = CreatePolyCurveNode(); break;
                case nameof(PolyNode): n = CreatePolyNode(); break;
                case nameof(BezierNode): n = CreateBezierNode(); break;
                case nameof(GroupNode): n = CreateGroupNode(); break;
                default: throw new InvalidDataException($"Shape type '{Type}' is not supported.");
            }
            n.Name = Name; n.Visible = Visible; n.Locked = Locked;
            n.Position = Position.ToCore(); n.Rotation = Rotation; n.Scale = Scale ?? 1f; n.BlendMode = (BlendMode)BlendMode;
            n.Smoothing = Smoothing; n.CarveOffset = CarveOffset;
            n.FillColor = FillColor.ToCore(); n.StrokeColor = StrokeColor.ToCore(); n.StrokeEnabled = StrokeEnabled;
            return n;
        }

        /// <summary>
        /// Converts children recursively in file order. Validate has already rejected a group
        /// without a child list, so the empty fallback only matters on other paths.
        /// </summary>
        private GroupNode CreateGroupNode() {
            var g = new GroupNode { Id = Id, Offset = Offset ?? 0f, Outline = Outline ?? 0f };
            foreach(var childDto in (Children ?? new List<NodeDto>())) g.Children.Add(childDto.ToCore());
            return g;
        }

        /// <summary>
        /// Segment endpoints are dereferenced directly. This relies on Validate having rejected
        /// segments with a null A or B.
        /// </summary>
        private StrokeNode CreateStrokeNode() {
            var s = new StrokeNode { Id = Id, Thickness = Thickness ?? 1 };
            if(Segments is not null) foreach(var x in Segments) s.Segments.Add(new StrokeNode.Segment(x.A.ToCore(), x.B.ToCore()));
            return s;
        }

        private PolyCurveNode CreatePolyCurveNode() {
            var pc = new PolyCurveNode { Id = Id };
            if(Points is not null) foreach(var p in Points) pc.Points.Add(p.ToCore());
            return pc;
        }

        private PolyNode CreatePolyNode() {
            var p = new PolyNode { Id = Id };
            if(Vertices is not null) foreach(var v in Vertices) p.Vertices.Add(v.ToCore());
            return p;
        }

        /// <summary>
        /// Points are cleared only when the file has a list. A missing list keeps whatever points a
        /// new BezierNode starts with, while an empty list leaves it with none.
        /// </summary>
        private BezierNode CreateBezierNode() {
            var b = new BezierNode { Id = Id, Thickness = Thickness ?? 10 };
            if(Points is not null) { b.Points.Clear(); foreach(var p in Points) b.Points.Add(p.ToCore()); }
            return b;
        }
    }
    /// <summary>
    /// A stroke segment stored as its two endpoints. An omitted endpoint reads as (0,0).
    /// </summary>
    private class SegmentDto
    {
        public Vec2Dto A { get; set; } = new();
        public Vec2Dto B { get; set; } = new();
    }
    /// <summary>
    /// An omitted X or Y reads as 0.
    /// </summary>
    private class Vec2Dto
    {
        public float X { get; set; }
        public float Y { get; set; }
        public static Vec2Dto From(Vec2 v) => new() { X = v.X, Y = v.Y };
        public Vec2 ToCore() => new Vec2(X, Y);
    }
    /// <summary>
    /// The channels are bytes. An omitted channel, including alpha, reads as 0.
    /// </summary>
    private class ColorDto
    {
        public byte R { get; set; }
        public byte G { get; set; }
        public byte B { get; set; }
        public byte A { get; set; }
        public static ColorDto From(ColorRgba c) => new() { R = c.R, G = c.G, B = c.B, A = c.A };
        public ColorRgba ToCore() => new ColorRgba(R, G, B, A);
    }

    /// <summary>
    /// With validate left true, a document that Validate would refuse on load, for example one with
    /// duplicate ids or a NaN coordinate, is not turned into text. Validate's id replacement
    /// changes only the DTO, so the written file can hold a new id while the document keeps its
    /// empty one.
    /// </summary>
    public static string SerializeProject(Document document, bool validate = true)
    {
        ArgumentNullException.ThrowIfNull(document);
        var dto = ProjectDto.FromDocument(document);
        if (validate) dto.Validate();
        return JsonConvert.SerializeObject(dto, Formatting.Indented, Settings);
    }

    /// <summary>
    /// The JSON literal null deserializes to null and is rejected. This method has no size cap and
    /// does not wrap Json.NET exceptions; LoadProject adds both.
    /// </summary>
    public static Document DeserializeProject(string json)
    {
        var dto = JsonConvert.DeserializeObject<ProjectDto>(json, Settings) ??
            throw new InvalidDataException("The file does not contain a Phantom Canvas project.");
        dto.Validate();
        return dto.ToDocument();
    }

    /// <summary>
    /// The size limit counts UTF-8 bytes, so multi-byte characters weigh more than their string
    /// length. FilePath and IsDirty change only after AtomicFile.Write returns without throwing.
    /// </summary>
    public void SaveProject(Document document, string path)
    {
        string json = SerializeProject(document);
        byte[] payload = Encoding.UTF8.GetBytes(json);
        if (payload.Length > MaximumProjectBytes)
            throw new InvalidDataException("This project exceeds the 64 MB project size limit.");
        AtomicFile.Write(path, stream => stream.Write(payload));
        document.FilePath = Path.GetFullPath(path);
        document.IsDirty = false;
    }

    /// <summary>
    /// Validates before building, so a live document that would fail to load makes this throw
    /// InvalidDataException instead of returning a copy.
    /// </summary>
    public static Document CreateSnapshot(Document document)
    {
        var dto = ProjectDto.FromDocument(document);
        dto.Validate();
        return dto.ToDocument();
    }

    /// <summary>
    /// The file length is checked before any text is read. FileShare.Read lets other readers open
    /// the file at the same time.
    /// </summary>
    public Document LoadProject(string path)
    {
        using var file = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
        if (file.Length > MaximumProjectBytes)
            throw new InvalidDataException("This project exceeds the 64 MB project size limit.");
        // The Document is created only after Validate succeeds, so a failure returns nothing and
        // leaves the caller's document untouched.
        try {
            using var reader = new StreamReader(file);
            string json = reader.ReadToEnd();
            var dto = JsonConvert.DeserializeObject<ProjectDto>(json, Settings) ??
                throw new InvalidDataException("The file does not contain a Phantom Canvas project.");
            dto.Validate();
            var doc = dto.ToDocument();
            doc.FilePath = Path.GetFullPath(path);
            doc.IsDirty = false;
            return doc;
        }
        catch (Exception ex) when (ex is JsonException or FormatException or OverflowException or ArgumentException)
        {
            // Parser and conversion errors of the listed types become InvalidDataException, with
            // the original kept as the inner exception. InvalidDataException from Validate is not
            // caught and passes through unchanged.
            throw new InvalidDataException("The project contains invalid data. The current document has not been replaced.", ex);
        }
    }
}
