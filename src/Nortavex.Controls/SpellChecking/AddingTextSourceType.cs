/*
 * Source kinds for adding text, implicitly numbered Ignore 0, User 1, Global 2.
 */
namespace Nortavex.Controls.SpellChecking
{
    internal enum AddingTextSourceType
    {
        Ignore,
        User,
        Global
    }
}
