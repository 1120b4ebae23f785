using System;
using System.Collections.Generic;
using GaldaTix.Utils;

namespace GaldaTix.WebMagazinSync
{
	/// <summary>
	/// Список заданий обмена (письма, файлы) веб магазинов всех баз Маркета.
	/// </summary>
	/// <typeparam name="T">Задание обмена.</typeparam>
	public abstract class WebMagazinExchange<T> : IDisposable where T : ExchangeJob
	{
		private readonly List<T> jobs = new List<T>();
		private readonly object syncJobs = new object();

		/// <summary>
		/// Загружает ожидающие выполнения задания веб магазина.
		/// </summary>
		protected abstract IEnumerable<T> LoadJobs(string marketBaseName, WebMagazin webMagazin);

		/// <summary>
		/// Запускает выполнение задания.
		/// </summary>
		protected abstract void StartJob(T exchangeJob);

		/// <summary>
		/// Останавливает выполнение задания.
		/// </summary>
		protected abstract void StopJob(T exchangeJob);

		/// <summary>
		/// Загружает и запускает задания веб магазина.
		/// </summary>
		public void Start(string marketBaseName, WebMagazin webMagazin)
		{
			foreach (T exchangeJob in LoadJobs(marketBaseName, webMagazin))
			{
				AddJob(exchangeJob);
				StartJob(exchangeJob);
			}
		}

		/// <summary>
		/// Останавливает и убирает из списка все задания веб магазина.
		/// </summary>
		public void Stop(string marketBaseName, int idWebMagazin)
		{
			List<T> stopJobs;
			lock (syncJobs)
			{
				Predicate<T> isWebMagazinJob = j => j.IdWebMagazin == idWebMagazin &&
					string.Compare(j.MarketBaseName, marketBaseName, StringComparison.OrdinalIgnoreCase) == 0;
				stopJobs = jobs.FindAll(isWebMagazinJob);
				jobs.RemoveAll(isWebMagazinJob);
			}
			foreach (T exchangeJob in stopJobs)
				StopJob(exchangeJob);
		}

		/// <summary>
		/// Добавляет задание в список.
		/// </summary>
		protected void AddJob(T exchangeJob)
		{
			lock (syncJobs)
				jobs.Add(exchangeJob);
		}

		/// <summary>
		/// Убирает выполненное задание из списка.
		/// </summary>
		protected void RemoveJob(T exchangeJob)
		{
			lock (syncJobs)
				jobs.Remove(exchangeJob);
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Забывает все задания (наследник к этому времени уже остановил их выполнение).
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			lock (syncJobs)
				jobs.Clear();
		}
	}
}
