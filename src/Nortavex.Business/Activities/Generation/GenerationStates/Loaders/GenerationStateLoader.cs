/*
 * Builds generation states: CreateGenerationState makes a new T and runs the overridable fill
 * step. Subclasses extend that step by calling the base first and then adding their own fields.
 * Each concrete loader must set dataProvider in its constructor.
 */
using System;

using Nortavex.Business.Activities.Generation.GenerationStates.DataProviders;

namespace Nortavex.Business.Activities.Generation.GenerationStates.Loaders
{
	public abstract class GenerationStateLoader<T> : IGenerationStateLoader<T> where T : GenerationState, new()
	{
		protected IDataProvider dataProvider;

		public virtual T CreateGenerationState()
		{
			// Fails early with a clear message rather than with a null reference inside the fill
			// step.
			if (dataProvider == null)
			{
				throw new InvalidOperationException("dataProvider has not been initialized");
			}

			var generationState = new T();
			FillGenerationStateProperties(generationState, dataProvider);
			return generationState;
		}

		protected virtual void FillGenerationStateProperties(T generationState, IDataProvider dataProvider)
		{
			generationState.Id = dataProvider.GetId();
			generationState.LanguageId = dataProvider.GetLanguageId();
			generationState.PersonnelId = dataProvider.GetPersonnelId();
			generationState.ProjectId = dataProvider.GetProjectId();
			generationState.AccountId = dataProvider.GetAccountId();
			generationState.AccountContactId = dataProvider.GetAccountContactId();
			generationState.ProjectAccountId = dataProvider.GetProjectAccountId();
			generationState.ActivityId = dataProvider.GetActivityId();
			generationState.ActivityItemId = dataProvider.GetActivityItemId();
		}
	}
}
