/*
 * Holds one entry of an FTP detailed directory listing, given directly or parsed from a listing
 * line by reading its tokens from the end. A line that cannot be parsed yields an item whose Name
 * is null.
 */
using System;
using System.Globalization;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Connection
{
   public struct FtpDirectoryItem
   {
      public string Name { get; }
      public DateTime DateCreated { get; }
      public long Size { get; }

      public FtpDirectoryItem(string name, DateTime dateCreated, long size)
      {
         Name = name;
         DateCreated = dateCreated;
         Size = size;
      }

      /// <summary>
      /// Parses a Unix-style listing line from the end: the last token is the name, the three
      /// before it the date, and the one before those the size. Example: "-rw-r--r-- 1 u g 1234 Mar
      /// 5 14:30 a.csv" gives name a.csv, size 1234 and the date Mar 5 14:30. A line with fewer
      /// than six tokens keeps all the defaults.
      /// </summary>
      public FtpDirectoryItem(string line): this(null, DateTime.MinValue, 0)
      {
         string[] tokens = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);

         if (tokens != null)
         {
            var len = tokens.Length - 1;
            if (len > 4)
            {
               Name = tokens[len];

               DateTime dateTime;
               if (!DateTime.TryParseExact(tokens[len - 3] + " " + tokens[len - 2] + " " + tokens[len - 1], "MMM d HH:mm", CultureInfo.InvariantCulture,
                                           DateTimeStyles.None, out dateTime))
                  if (!DateTime.TryParseExact(tokens[len - 3] + " " + tokens[len - 2] + " " + tokens[len - 1], "MMM d yyyy", CultureInfo.InvariantCulture,
                                              DateTimeStyles.None, out dateTime))
                     Name = null;

               if (dateTime != DateTime.MinValue)
               {
                  var utcDateTime = DateTime.SpecifyKind(dateTime, DateTimeKind.Utc);
                  var localDateTime = utcDateTime.ToLocalTime();
                  DateCreated = localDateTime;
               }

               long size;
               if (!long.TryParse(tokens[len-4], out size))
                  Name = null;
               else 
                  Size = size;
            }
         }
      }

      /// <summary>
      /// The hash depends on Name only, and an item without a name hashes to 0.
      /// </summary>
      public override int GetHashCode()
      {
         if (Name == null)
            return 0;
         return Name.GetHashCode();
      }
   }
}
