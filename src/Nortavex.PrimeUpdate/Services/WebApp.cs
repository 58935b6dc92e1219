/*
 * Data holder for a web application's id, name, pool, path, server name and root.
 */
namespace Nortavex.PrimeUpdate.Services
{
    public class WebApp
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string Pool { get; set; }
        public string Path { get; set; }
        public string ServerName { get; set; }
        public string Root { get; set; }

    }
}
