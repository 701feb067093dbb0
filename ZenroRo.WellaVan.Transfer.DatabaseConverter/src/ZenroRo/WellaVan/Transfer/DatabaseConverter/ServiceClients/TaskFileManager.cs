using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Security;
using ZenroRo.WellaVan.Transfer.Core;
using ZenroRo.WellaVan.Transfer.Core.Services;
using ZenroRo.WellaVan.Transfer.Client.Plugins;
using ZenroRo.WellaVan.Transfer.DatabaseConverter.Model;

namespace ZenroRo.WellaVan.Transfer.DatabaseConverter.ServiceClients
{
	sealed class TaskFileManager : ClientBase<ITaskFileManager>, ITaskFileManager
	{
		public TaskFileManager(string uri) : base(uri)
		{
		}

		public void UpdateFiles(Guid id, object info, ITaskInfoConfigurator configurator) {
			UpdateFiles(id, configurator.GetTaskFiles(info));
		}
		#region ITaskFileManager Members

		public void UpdateFiles(Guid id, IEnumerable<TaskFile> files) {
			var workingTaskFiles = files.Where(tf => string.Equals(tf.OriginalComputer, Environment.MachineName, StringComparison.Ordinal) || IsAvailableUncFile(tf)).ToArray();
			var addOrUpdate = CheckTaskFiles(id, Array.ConvertAll(workingTaskFiles, tf => TaskFile.FromOriginalFile(tf.OriginalName)));
			var requestedFiles = addOrUpdate.ToDictionary(f => f.OriginalName, f => f, StringComparer.OrdinalIgnoreCase);
			foreach (var tf in files.Where(x => requestedFiles.ContainsKey(x.OriginalName))) {
				requestedFiles[tf.OriginalName].CopyTo(tf);
			}
			UpdateTaskFiles(TaskFileData.Create(id, requestedFiles.Keys));
		}

		private static bool IsAvailableUncFile(TaskFile file)
		{
            Uri uri = null;
            if (!Uri.TryCreate(file.OriginalName, UriKind.Absolute, out uri))
            {
                return false;
            }
            if (!uri.IsUnc)
            {
                return false;
            }
            try
            {
                return new FileInfo(file.OriginalName).Exists;
            }
            catch (IOException)
            {

                return false;
            }
            catch (UnauthorizedAccessException)
            {
                return false;
            }
            catch (SecurityException)
            {
                return false;
            }
        }

        public IEnumerable<TaskFile> CheckTaskFiles(Guid task, IEnumerable<TaskFile> files) {
			return TryClientOperation(client => client.CheckTaskFiles(task, files));
		}

        public void UpdateTaskFiles (TaskFileData files) {
			TryClientOperation(client => client.UpdateTaskFiles(files));
		}

		#endregion
	}
}
