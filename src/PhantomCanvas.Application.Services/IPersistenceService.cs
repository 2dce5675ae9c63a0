/*
 * Saves a document to a file path and loads one from a path.
 */
using PhantomCanvas.Core.Scene;

namespace PhantomCanvas.Application.Services;

public interface IPersistenceService
{
    void SaveProject(Document document, string path);
    Document LoadProject(string path);
}
