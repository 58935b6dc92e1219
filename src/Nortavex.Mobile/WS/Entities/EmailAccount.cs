namespace Nortavex.WS.Entities
{
    /// <summary>
    /// A sender address the user may use; team is set for a team's shared account.
    /// </summary>
    public class EmailAccount
    {
        public string email;
        public bool isDefault;
        public TitleListItem team;
        public TitleListItem sensitivity;
    }
}
