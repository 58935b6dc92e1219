/*
 * Creates, updates and deletes rental pause intervals, saves them to a DB script, and exposes one
 * pause interval.
 */
namespace Nortavex.Business.Sales.Rental
{
   using OblaTec.BW2Browser.Database;

   public interface IRentalNotePauseUpdater
   {
      RentalPauseInterval RentalPauseInterval { get; }

      void Create(RentalPauseInterval pauseInterval);

      void Update(RentalPauseInterval pauseInterval);

      void Delete(RentalPauseInterval pauseInterval);

      void SaveToDBScript(DBScript dbs);
   }
}
