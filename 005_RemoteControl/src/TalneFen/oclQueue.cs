/*
 * A FIFO queue whose enqueue, dequeue and bulk operations each run under a lock on the instance
 * itself. Enumeration walks a copy taken under that lock.
 */
using System.Collections;
using System.Collections.Generic;

namespace TalneFen {
    public sealed class oclQueue<T>: Queue<T> {
        /// <summary>
        /// Always refers to this same object; it serves as both the lock target and the storage.
        /// </summary>
        private readonly Queue<T> m_Queue;

        public oclQueue() {
            m_Queue = this;
        }
        public oclQueue(int capacity) : base(capacity) {
            m_Queue = this;
        }
        public oclQueue(IEnumerable<T> collection) : base(collection) {
            m_Queue = this;
        }


        /// <summary>
        /// Copies the items inside the lock, then yields from the copy, so changes made during
        /// iteration are not seen.
        /// </summary>
        public new IEnumerator<T> GetEnumerator() {
            Queue<T> ClonedQueue;
            lock (m_Queue) {
                ClonedQueue = new Queue<T>(m_Queue);
            }
            // ReSharper disable once InconsistentlySynchronizedField
            foreach (T TSE in ClonedQueue) {
                yield return TSE;
            }
        }

        public new void Enqueue(T item) {
            lock (m_Queue) {
                m_Queue.Enqueue(item);
            }
        }

        public new T Dequeue() {
            lock (m_Queue) {
                // On an empty queue this throws InvalidOperationException, and the lock is
                // released as the exception leaves.
                return m_Queue.Dequeue();
            }
        }

        public void EnqueueAll(IEnumerable<T> ItemsToQueue) {
            // Adds the whole sequence under one lock, so other threads never see only part of it.
            lock (m_Queue) {
                foreach (T TSE in ItemsToQueue)
                    m_Queue.Enqueue(TSE);
            }
        }
        public void EnqueueAll(List<T> ItemsToQueue) {
            lock (m_Queue) {
                foreach (T TSE in ItemsToQueue)
                    m_Queue.Enqueue(TSE);
            }
        }

        /// <summary>
        /// Empties the queue in FIFO order under one lock. For example, a queue holding a, b, c
        /// returns [a, b, c] and ends with Count 0. An empty queue returns an empty list.
        /// </summary>
        public List<T> DequeueAll() {
            lock (m_Queue) {
                List<T> DequeuedItems = new List<T>();
                while (m_Queue.Count > 0)
                    DequeuedItems.Add(m_Queue.Dequeue());

                return DequeuedItems;
            }
        }        
    }
}
