/*
 * Buffers items in a locked FIFO and hands each one to a callback on thread-pool workers. Enqueue
 * and EnqueueRange add under the buffer lock, clear the empty state and start workers while fewer
 * than the maximum run. Each worker dequeues and calls back until it finds the buffer empty, then
 * lowers the worker count and sets the empty event. Assigned blocking queues make a worker wait
 * for them to drain before each callback, and optional performance counters mirror item and worker
 * counts.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;

namespace TORBELIO.FSMonitoring.Service.LogWriter
{
	public class FifoQueue<TItem> : IDisposable
	{
        public delegate bool QueueCallBack(TItem oItem);

        protected string _name = "FifoQueue";
		protected Queue<TItem> _aBuffer;
		
		protected QueueCallBack _cbOnDequeue;
		/// <summary>
		/// 1 once a worker has found the buffer empty, 0 after any add; kept in step with
		/// _evQueueEmpty, which starts signalled.
		/// </summary>
		protected int _emptyFlag = 1;
		/// <summary>
		/// Workers currently running MainEP; Enqueue compares it with _maxThreads, default 3,
		/// before starting another.
		/// </summary>
		protected int _cntThreads = 0;
		protected int _maxThreads = 3;
		protected int _threadTimeout = -1;
		protected ManualResetEvent _evQueueEmpty = new ManualResetEvent(true);

		protected FifoQueue<TItem>[] _blockingQueues;
		protected WaitHandle[] _blockings;
		protected int _blockTimeout = -1;

		protected PerformanceCounter _perfCntItems = null;
		protected PerformanceCounter _perfCntThreads = null;

		public int Count
		{
			get
			{
                if (_aBuffer == null)
                {
                    return 0;
                }

				int cnt;
				lock(_aBuffer)
				{
					cnt = _aBuffer.Count;
				}
                return cnt;
			}
		}

		public int NumThreads
		{
			get
			{
				return _cntThreads;
			}
		}

		public WaitHandle QueueEmptySignal
		{
			get
			{
				return _evQueueEmpty;
			}
		}

		public bool Empty
		{
			get
			{
				return (_emptyFlag == 1);
			}
		}

		public string Name
		{
			get
			{
				return _name;
			}
			set
			{
				_name = value;
			}
		}
		
		public FifoQueue(QueueCallBack cbOnDequeue)
		{
			_cbOnDequeue = cbOnDequeue;
			_aBuffer = new Queue<TItem>();
		}

		public FifoQueue(QueueCallBack cbOnDequeue, int maxThreads)
		{
			_cbOnDequeue = cbOnDequeue;
			// Clamped so at least one worker can run: 0 or a negative value gives 1.
			_maxThreads = Math.Max(1, maxThreads);
			_aBuffer = new Queue<TItem>();
		}

		~FifoQueue()
		{
			Dispose(false);
		}
		
		public bool WaitEmpty(int nTimeout)
		{
			return _evQueueEmpty.WaitOne(nTimeout, false);
		}

		public void AssignBlockingQueues(List<FifoQueue<TItem>> queues)
		{
			AssignBlockingQueues(queues, -1);
		}

		public void AssignBlockingQueues(List<FifoQueue<TItem>> queues, int blockTimeout)
		{
			if (queues == null || queues.Count == 0)
			{
				_blockings = null;
				_blockingQueues = null;
			}
			else
			{
				_blockingQueues = queues.ToArray();
				_blockTimeout = (blockTimeout < 0) ? -1 : blockTimeout;
				_blockings = new WaitHandle[queues.Count];

				for (int i = 0; i < queues.Count; i++)
				{
					_blockings[i] = _blockingQueues[i].QueueEmptySignal;
				}
			}
		}

		/// <summary>
		/// Returns the buffer length just after the add, or -1 if an exception was caught and
		/// traced.
		/// </summary>
		public int Enqueue(TItem oItem)
		{
			int numItems = -1;

			try
			{
				lock(_aBuffer)
				{	
					_aBuffer.Enqueue(oItem);
					// Reset under the same lock under which a draining worker sets it, so the two
					// cannot interleave and leave the event signalled with an item pending.
					_evQueueEmpty.Reset();
					System.Threading.Interlocked.Exchange(ref _emptyFlag, 0);
					IncrementCounterNumItems();

                    numItems = _aBuffer.Count;

				}

				if (_cntThreads < _maxThreads) // exeeds number of threads not to be exeeded
				{
					WaitCallback cb_mainEP = new WaitCallback(MainEP);
					ThreadPool.QueueUserWorkItem(cb_mainEP);
					System.Threading.Interlocked.Increment(ref _cntThreads);
					IncrementCounterNumThreads();
				}
			}
			catch (Exception e)
			{
				IxrorioTrace.ErrorFormat("FifoQueue::Enqueue({0}), exception : '{1}'", Name, e.Message);
			}

			return numItems;
		}

		public int EnqueueRange(IList<TItem> aItems)
		{
			int numItems = -1;

			try
			{
				lock(_aBuffer)
				{
					foreach (TItem o_Item in aItems)
					{
						_aBuffer.Enqueue(o_Item);
					}
					if (aItems.Count > 0)
					{
						_evQueueEmpty.Reset();
						System.Threading.Interlocked.Exchange(ref _emptyFlag, 0);
					}
					IncrementCounterNumItemsAt(aItems.Count);

                    numItems = _aBuffer.Count;
				}

				// Starts one worker per added item until the maximum is reached: with none
				// running, the default maximum of 3 and five items, three start; with one item,
				// one starts.
				for(int i = 0; _cntThreads < _maxThreads && i < aItems.Count; i++) // exeeds number of threads not to be exeeded
				{
					WaitCallback cb_mainEP = new WaitCallback(MainEP);
					ThreadPool.QueueUserWorkItem(cb_mainEP);
					System.Threading.Interlocked.Increment(ref _cntThreads);
					IncrementCounterNumThreads();
				}
			}
			catch (Exception e)
			{
				IxrorioTrace.ErrorFormat("FifoQueue::EnqueueRange({0}), exception : '{1}'", Name, e.Message);
			}

			return numItems;
		}

		
		internal void AssignCounters(PerformanceCounter numItems, PerformanceCounter numThreads)
		{
			_perfCntItems = numItems;
			_perfCntThreads = numThreads;
		}

		/// <summary>
		/// Each pool worker loops here and leaves only after finding the buffer empty under the
		/// lock; the callback runs outside the lock so other workers and Enqueue are not held up
		/// while it works.
		/// </summary>
		protected void MainEP(object oObj)
		{
			while(true)
			{
				TItem oItem = default(TItem);
				lock(_aBuffer)
				{
					// If the queue is empty stop the thread
					if (_aBuffer.Count == 0)
					{
						System.Threading.Interlocked.Decrement(ref _cntThreads);
						System.Threading.Interlocked.Exchange(ref _emptyFlag, 1);
						// lock(this) pairs with Dispose, which nulls the event under the same
						// lock, so the event is not set after disposal.
						lock(this)
						{
							if (_evQueueEmpty != null)
							{
								_evQueueEmpty.Set();
							}
						}

						DecrementCounterNumThreads();
						break;
					}

					oItem = _aBuffer.Dequeue();
					DecrementCounterNumItems();
				}

				// Dequeue until the queue is empty.
				if (_cbOnDequeue != null)
				{
					BlockOnQueues();

					try
					{
						// The callback's bool result is ignored; an exception is traced and the
						// worker moves on to the next item.
						_cbOnDequeue.Invoke(oItem);
					}
					catch (Exception e)
					{
						IxrorioTrace.ErrorFormat("FifoQueue({0}), callback exception : '{1}'", Name, e.Message);
					}
				}
			}
		}

		protected void BlockOnQueues()
		{
			if (_blockingQueues != null)
			{
				int i = 0;
				// Finds the first blocker that still has items; if all are empty the wait is
				// skipped, otherwise the worker waits until every blocker is empty or the timeout
				// passes, then proceeds either way.
				while (i < _blockingQueues.Length && _blockingQueues[i].Empty)
				{
					i++;
				}

				if (i < _blockingQueues.Length)
				{
                    WaitHandle.WaitAll(_blockings, _blockTimeout, false);
				} 
			}
		}

		/// <summary>
		/// Builds a header with name, length and worker count, then scans for the first item equal
		/// to probe and adds its 1-based position: with a, b, c queued and probe b, the line reads
		/// 2 : b.
		/// </summary>
		public string Report(TItem probe)
		{
			System.Text.StringBuilder sb = new System.Text.StringBuilder();
			int i = 0;

            lock(_aBuffer)
			{
				sb.AppendFormat("{0} : length = {1}\n, numThreads = {2}", _name, _aBuffer.Count, _cntThreads);
				foreach (TItem item in _aBuffer)
				{
					i++;
					if (item.Equals(probe))
					{
						sb.AppendFormat("  ....\n  {0} : {1}\n  ....\n", i, item);
						break;
					}
				}				
			}

			return sb.ToString();
		}

		protected void IncrementCounterNumItems()
		{
			if (_perfCntItems != null)
			{
				_perfCntItems.Increment();
			}
		}

		protected void DecrementCounterNumItems()
		{
			if (_perfCntItems != null)
			{
				_perfCntItems.Decrement();
			}
		}
		
		protected void IncrementCounterNumItemsAt(int cnt)
		{
			if (_perfCntItems != null)
			{
				_perfCntItems.IncrementBy(cnt);
			}
		}
		
		protected void IncrementCounterNumThreads()
		{
			if (_perfCntThreads != null)
			{
				_perfCntThreads.Increment();
			}
		}

		protected void DecrementCounterNumThreads()
		{
			if (_perfCntThreads != null)
			{
				_perfCntThreads.Decrement();
			}
		}

		protected virtual void Dispose(bool disposing)
		{
			// Threads still draining skip the event once it is disposed; the callback is
			// cleared, so they drop later items.
			lock(this)
			{
				if (_evQueueEmpty != null)
				{
					_evQueueEmpty.Dispose();
				}
				_evQueueEmpty = null;
				_cbOnDequeue = null;
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
	}
}
