/*
 * Holds BuilderModel wrappers in insertion order and gives each a sequential id from a counter
 * that starts at 1 and is never reset, not even by Clear. Every changing method raises Modified
 * once after its change, including AddRange with an empty sequence. The collection also works out
 * a single account shared by all models and can be enumerated over its models.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing.Builders;

namespace Nortavex.Business.Finance.Processing.ManualMatching
{
	public class BuilderModelCollection : IEnumerable<BuilderModel >, IEnumerable
	{
		private readonly List<BuilderModel> models;
		private int nextId;

		public event EventHandler Modified;

		public BuilderModelCollection()
		{
			this.models = new List<BuilderModel>();
			this.nextId = 1;
		}

		public BuilderModelCollection( IEnumerable<IProcessingBuilder> builders )
			: this()
		{
			this.AddRange( builders: builders );
		}

		private void OnModified( EventArgs e )
		{
			Modified?.Invoke( sender: this, e );
		}

		public void Clear() 
		{
			this.models.Clear();
			this.OnModified( e: EventArgs.Empty );
		}

		public void ReplaceModels( BuilderModelCollection collection )
		{
			this.models.Clear();
			foreach ( BuilderModel builderModel in collection )
			{
				// Only the builders are copied. Each gets a fresh id from this collection's
				// counter, so the ids differ from those in the source collection.
				this.models.Add( item: this.CreateModel( builder: builderModel.Builder ) );
			}
			this.OnModified( e: EventArgs.Empty );
		}

		public void Add( IProcessingBuilder builder )
		{
			this.models.Add( item: this.CreateModel( builder: builder ) );
			this.OnModified( e: EventArgs.Empty );
		}

		public void AddRange( IEnumerable<IProcessingBuilder> builders )
		{
			foreach ( IProcessingBuilder builder in builders )
			{
				this.models.Add( item: this.CreateModel( builder: builder ) );
			}
			this.OnModified( e: EventArgs.Empty );
		}
		
		public BuilderModel GetById( long id )
		{
			// Single throws when no model has the id, for example an id that was in use before
			// ReplaceModels or Clear.
			return this.models.Where( x => x.Id == id ).Single();
		}

		private BuilderModel CreateModel( IProcessingBuilder builder )
		{
			return new BuilderModel( builder: builder, id: this.nextId++ );
		}

		public long AccountId
		{
			get
			{
				// Models with account 0 are skipped. The result is the common account, or 0 as
				// soon as two differ. Example: accounts 0, 7, 7 give 7; accounts 7, 0, 9 give 0.
				long accountId = 0;
				foreach ( BuilderModel model in this.models )
				{
					long myAccountId = model.AccountId;
					if ( myAccountId == 0 )
					{
						continue;
					}
					if ( accountId == 0 )
					{
						accountId = myAccountId;
						continue;
					}
					if ( accountId != myAccountId )
					{
						accountId = 0;
						break;
					}
				}
				return accountId;
			}
		}
		
		#region IEnumerable implementation
		IEnumerator<BuilderModel> IEnumerable<BuilderModel>.GetEnumerator()
		{
			return this.models.GetEnumerator();
		}
		
		IEnumerator IEnumerable.GetEnumerator()
		{
			return this.models.GetEnumerator();
		}
		#endregion
	}
}
