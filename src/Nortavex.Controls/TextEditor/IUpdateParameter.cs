namespace Nortavex.Controls.TextEditor
{
    /// <summary>
    /// What an editor's UpdateProperty is told about the change it writes back (e.g.
    /// HTMLTextEditorParameter); the editors test for the kind they know.
    /// </summary>
    public interface IUpdateParameter
    {
    }
}
