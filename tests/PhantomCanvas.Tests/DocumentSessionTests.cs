/*
 * Tests for DocumentSession, which wraps a Document with scoped edits and an undo history, and for
 * the DocumentHistory beneath it. An edit is opened with BeginEdit and changes the live document,
 * and it is kept only if Commit is called before it is disposed. Nested edits fold into the
 * outermost one. The tests check undo and redo labels, the DocumentReplaced event, roll-back of
 * abandoned edits, the saved-state marker and the history's size limit.
 */
using PhantomCanvas.Application.Services;
using PhantomCanvas.Core.Common;
using PhantomCanvas.Core.Scene;
using Xunit;

namespace PhantomCanvas.Tests;

public class DocumentSessionTests
{
    private static readonly DocumentService Shapes = new();

    /// <summary>
    /// Runs change inside one edit scope. Passing commit: false disposes the edit without
    /// committing it, which the tests use to make it roll back.
    /// </summary>
    private static void Edit(DocumentSession session, string label, Action<Document> change, bool commit = true)
    {
        using var edit = session.BeginEdit(label);
        change(session.Document);
        if (commit) edit.Commit();
    }

    [Fact]
    public void Committed_edits_undo_and_redo_with_their_selection()
    {
        var session = new DocumentSession(Shapes.CreateDocument());
        int replaced = 0;
        // Undo and Redo each raise DocumentReplaced, so the count reaches 2 by the end.
        session.DocumentReplaced += () => replaced++;

        Edit(session, "Add circle", doc =>
        {
            Shapes.AddCircle(doc, new Vec2(0, 0), 10);
            doc.SelectNode(doc.Layers[0].Nodes[0].Id, false);
        });
        var id = session.Document.Layers[0].Nodes[0].Id;
        Assert.Equal("Undo Add circle", session.UndoLabel);

        session.Undo();
        Assert.Empty(session.Document.Layers[0].Nodes);
        Assert.Equal("Redo Add circle", session.RedoLabel);

        // Redo brings back the same node id and the selection that was recorded with the edit.
        session.Redo();
        Assert.Equal(id, Assert.Single(session.Document.Layers[0].Nodes).Id);
        Assert.Equal([id], session.Document.SelectedNodes);
        Assert.Equal(2, replaced);
    }

    [Fact]
    public void An_uncommitted_edit_rolls_back_even_when_only_an_inner_edit_is_abandoned()
    {
        var session = new DocumentSession(Shapes.CreateDocument());

        Edit(session, "Add", doc => Shapes.AddCircle(doc, new Vec2(0, 0), 10), commit: false);
        Assert.Empty(session.Document.Layers[0].Nodes);

        // Undo is refused while an edit is open. Although outer is committed, the abandoned inner
        // edit rolls back the whole outer edit, including the circle added after it, and no
        // history entry is made.
        using (var outer = session.BeginEdit("Outer"))
        {
            Edit(session, "Inner", doc => Shapes.AddCircle(doc, new Vec2(0, 0), 10), commit: false);
            Shapes.AddCircle(session.Document, new Vec2(5, 5), 10);
            Assert.Throws<InvalidOperationException>(session.Undo);
            outer.Commit();
        }

        Assert.Empty(session.Document.Layers[0].Nodes);
        Assert.False(session.CanUndo);
    }

    [Fact]
    public void Nested_edits_make_one_entry_and_edits_that_change_nothing_make_none()
    {
        var session = new DocumentSession(Shapes.CreateDocument());

        // Only the outermost edit's label is recorded. A committed edit that changes nothing adds
        // no entry.
        using (var outer = session.BeginEdit("Two circles"))
        {
            Edit(session, "Inner", doc => Shapes.AddCircle(doc, new Vec2(0, 0), 10));
            Shapes.AddCircle(session.Document, new Vec2(5, 5), 10);
            outer.Commit();
        }
        Edit(session, "Nothing", _ => { });

        Assert.Equal(["Initial state", "Two circles"], session.HistoryLabels);
        Assert.Equal(2, session.Document.Layers[0].Nodes.Count);
    }

    [Fact]
    public void Unsaved_changes_follow_the_content_back_to_the_save_point()
    {
        var session = new DocumentSession(Shapes.CreateDocument());
        Assert.False(session.HasUnsavedChanges());

        Edit(session, "Add", doc => Shapes.AddCircle(doc, new Vec2(0, 0), 10));
        Assert.True(session.Document.IsDirty);
        // MarkSaved clears IsDirty. From then on dirtiness follows the content: undoing back to
        // the saved state clears the flag, and undoing past it sets the flag again.
        session.MarkSaved();
        Assert.False(session.Document.IsDirty);

        Edit(session, "Move", doc => doc.Layers[0].Nodes[0].Position = new Vec2(9, 9));
        Assert.True(session.HasUnsavedChanges());
        session.Undo();
        Assert.False(session.Document.IsDirty);
        session.Undo();
        Assert.True(session.Document.IsDirty);
    }

    [Fact]
    public void History_drops_the_redo_branch_on_a_new_entry_and_keeps_at_most_101_states()
    {
        var history = new DocumentHistory();
        var doc = new Document();
        // Reset creates the initial entry. Record returns false when the document matches the
        // current entry.
        history.Reset(doc);
        Assert.False(history.Record(doc, "Same"));

        doc.Name = "A";
        Assert.True(history.Record(doc, "Rename"));
        // The test carries on with the document Undo hands back, which no longer has the rename.
        doc = history.Undo(doc);
        Assert.Equal("Untitled", doc.Name);
        doc.Name = "B";
        // Recording after an undo discards the redo branch, so the "Rename" entry disappears.
        history.Record(doc, "Rename again");
        Assert.False(history.CanRedo);
        Assert.Equal(["Initial state", "Rename again"], history.Labels);

        // 120 further changes overflow the history. It keeps 101 states, with Position on the
        // newest at index 100.
        for (int i = 0; i < 120; i++)
        {
            doc.Name = "N" + i;
            history.Record(doc, "Step");
        }
        Assert.Equal(101, history.Labels.Count);
        Assert.Equal(100, history.Position);
    }
}
