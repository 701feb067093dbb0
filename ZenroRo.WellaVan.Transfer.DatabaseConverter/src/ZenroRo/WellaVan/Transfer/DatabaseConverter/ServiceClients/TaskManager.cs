using System;
using System.Collections.Generic;
using ZenroRo.WellaVan.Transfer.Core;
using ZenroRo.WellaVan.Transfer.Core.Services;
using ZenroRo.WellaVan.Transfer.DatabaseConverter.Model;

namespace ZenroRo.WellaVan.Transfer.DatabaseConverter.ServiceClients
{
	sealed class TaskManager : ClientBase<ITaskManager>, ITaskManager
	{
		public TaskManager(string uri) : base(uri)
		{
		}

		#region IItemManager<Task> Members

		public void AddItem(Task item)
		{
			TryClientOperation(client => client.AddItem(item));
		}

		public void Delete(Guid id)
		{
			TryClientOperation(client => client.Delete(id));
		}

		public Task GetItem(Guid id)
		{
			return TryClientOperation(client => client.GetItem(id));
		}

		public IEnumerable<Task> GetItems()
		{
			return TryClientOperation(client => client.GetItems());
		}

		public IEnumerable<string> GetItemTypes()
		{
			return TryClientOperation(client => client.GetItemTypes());
		}

		public void Rename(Guid id, string name)
		{
			TryClientOperation(client => client.Rename(id, name));
		}

		public void UpdateInfo(Guid id, object info)
		{
			TryClientOperation(client => client.UpdateInfo(id, info));
		}

		#endregion

		#region ITaskManager Members

		public Task Create(string type, string name)
		{
			return TryClientOperation(client => client.Create(type, name));
		}

		public void UpdateConfiguration(Guid id, TaskConfig configuration)
		{
			TryClientOperation(client => client.UpdateConfiguration(id, configuration));
		}

		public void AddTarget(Guid taskId, Guid targetId)
		{
			TryClientOperation(client => client.AddTarget(taskId, targetId));
		}

		public void RemoveTarget(Guid taskId, Guid targetId)
		{
			TryClientOperation(client => client.RemoveTarget(taskId, targetId));
		}

		public Schedule CreateSchedule(string type)
		{
			return TryClientOperation(client => client.CreateSchedule(type));
		}

		public void UpdateSchedule(Guid id, Schedule schedule)
		{
			TryClientOperation(client => client.UpdateSchedule(id, schedule));
		}

		#endregion
	}
}
