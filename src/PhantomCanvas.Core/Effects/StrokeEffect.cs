using PhantomCanvas.Core.Common;

namespace PhantomCanvas.Core.Effects;
