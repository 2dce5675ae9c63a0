/*
 * Runs an asynchronous job on a new background STA thread that pumps its own WPF dispatcher, and
 * reports the outcome through the returned task. It can optionally create and dispose a rendering
 * service on that thread. The dispatcher is shut down once the job ends, which lets Dispatcher.Run
 * return and the thread exit.
 */
using System.Threading;
using System.Windows.Threading;
using PhantomCanvas.Application.Services;

namespace PhantomCanvas.Infrastructure.Services;

/// <summary>
/// Runs export work on a dedicated STA dispatcher thread.
/// </summary>
internal static class ExportThread
{
    /// <summary>
    /// Renderer-free form: the factory yields null, nothing is disposed, and the work ignores its
    /// argument.
    /// </summary>
    public static Task RunAsync(Func<Task> work) =>
        RunAsync(() => null!, false, _ => work());

    public static Task RunAsync(
        Func<IRenderingService> createRenderer,
        bool ownsRenderer,
        Func<IRenderingService, Task> work
    )
    {
        // Continuations run asynchronously, so callers awaiting the task do not resume inline on
        // the export thread.
        var completion = new TaskCompletionSource(
            TaskCreationOptions.RunContinuationsAsynchronously
        );

        var thread = new Thread(() =>
        {
            var dispatcher = Dispatcher.CurrentDispatcher;
            // Makes awaits inside the work resume on this same dispatcher thread.
            SynchronizationContext.SetSynchronizationContext(
                new DispatcherSynchronizationContext(dispatcher)
            );

            _ = dispatcher.InvokeAsync(async () =>
            {
                Exception? failure = null;
                IRenderingService? renderer = null;
                try
                {
                    renderer = createRenderer();
                    await work(renderer);
                }
                catch (Exception ex)
                {
                    failure = ex;
                }
                finally
                {
                    if (ownsRenderer)
                    {
                        try
                        {
                            (renderer as IDisposable)?.Dispose();
                        }
                        catch (Exception ex)
                        {
                            // A disposal error is reported only when the work itself succeeded.
                            failure ??= ex;
                        }
                    }

                    dispatcher.BeginInvokeShutdown(DispatcherPriority.Background);

                    // Cancellation marks the task canceled rather than faulted.
                    if (failure is OperationCanceledException cancelled)
                        completion.TrySetCanceled(cancelled.CancellationToken);
                    else if (failure != null)
                        completion.TrySetException(failure);
                    else
                        completion.TrySetResult();
                }
            });

            Dispatcher.Run();
        })
        {
            IsBackground = true,
            Name = "Phantom Canvas export",
        };
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();

        return completion.Task;
    }
}
