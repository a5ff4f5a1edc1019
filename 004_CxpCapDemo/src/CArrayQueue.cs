using System;
using System.Collections.Generic;
using System.Threading;

namespace CxpCapDemo
{
    /// <summary>
    /// Fixed-size ring buffer. front is the next slot to read and rear the next slot to write;
    /// count tells full from empty when front equals rear.
    /// </summary>
    public class CArrayQueue<T>
    {
        /// <summary>
        /// items是存储队列元素的数组
        /// </summary>        
        private T[] items;
        /// <summary>
        /// 队头
        /// </summary>        
        public int front;
        /// <summary>
        /// 队尾
        /// </summary>        
        public int rear;
        /// <summary>
        /// count是用于记录队列中实际包含的元素数量
        /// </summary>        
        private int count;
        /// <summary>
        /// 队列长度
        /// </summary>  
        public int NeedCapacity;
        /// <summary>
        /// 获取队列的长度
        /// </summary>
        public int Count
        {
            get { return this.count; }
        }
        /// <summary>
        /// 获取队列的容量
        /// </summary>
        public int Capacity
        {
            get { return items != null ?  items.Length: 0; }
        }
        /// <summary>
        /// 构造函数 
        /// </summary>
        /// <param name="capacity"></param>
        public CArrayQueue(int capacity = 10)
        {
            // A negative capacity throws here. With capacity 0, every Enqueue returns -1 before
            // the modulo is reached.
            items = new T[capacity];
            front = 0;
            rear = 0;
            count = 0;
            // NeedCapacity is public. If a caller sets it to differ from the array length, Enqueue
            // and Dequeue return -2 without touching the queue.
            NeedCapacity = capacity;
        }
        /// <summary>
        /// Static, so one mutex serialises Enqueue and Dequeue across every queue instance of the
        /// same T, not only this one.
        /// </summary>
        private static Mutex mutex = new Mutex();
        /// <summary>
        /// 进队
        /// </summary>
        /// <param name="item"></param>
        /// return:0 成功，-1 容量已满
        /// -2 容量不匹配
        public int Enqueue(T item)
        {
            // 检查队列容量是否满足需求
            if (NeedCapacity != Capacity)
                return -2;
            mutex.WaitOne();
            // 检查队列是否已满
            if (count >= Capacity)
            {
                mutex.ReleaseMutex();
                // Yields the rest of the time slice, so a caller retrying on -1 lets the consumer
                // thread run.
                System.Threading.Thread.Sleep(0);
                return -1;
            }
            items[rear] = item;
            // Wraps to the start. With capacity 10 and rear 9, rear becomes 0.
            rear = (rear + 1) % Capacity;// 尾部索引+1
            count++;
            mutex.ReleaseMutex();
            return 0;
        }
        /// <summary>
        /// 出队
        /// </summary>
        /// <param name="n"></param>
        /// <returns>0 成功，-1 队列为空</returns>
        /// -2 容量不匹配
        public int Dequeue(out T n)
        {
            // 检查队列容量是否满足需求
            if (NeedCapacity != Capacity)
            {
                n = default(T);
                return -2;
            }
            mutex.WaitOne();
            // 检查队列是否为空
            if (count == 0)
            {
                n = default(T);
                mutex.ReleaseMutex();
                // Same yield as in Enqueue, for a consumer polling an empty queue.
                System.Threading.Thread.Sleep(0);
                return -1;
            }
            n = items[front];
            count--;
            front = (front + 1) % Capacity;
            mutex.ReleaseMutex();
            return 0;
        }
        /// <summary>
        /// 清空队列
        /// </summary>
        public void ClearQueue()
        {
            // The same mutex as Enqueue and Dequeue, so a clear never interleaves with them.
            mutex.WaitOne();
            // Only the indices are reset; stored elements stay in the array until overwritten.
            front = 0;
            rear = 0;
            count = 0;
            mutex.ReleaseMutex();
        }
        /// <summary>
        /// 查看队头元素
        /// </summary>
        public T Peek()
        {
            if (count == 0)
            {
                throw new Exception("Queue is empty");
            }
            return items[front];
        }
        /// <summary>
        /// 扩展队列容量
        /// </summary>   
        private void Expansion()
        {
            lock (this)
            {
                T[] newItems = new T[Capacity * 2]; // 假设扩容为当前容量的两倍            
                for (int i = front; i < count; i++) // 复制旧队列元素到新队列, 队尾已满,入队会失败,因并发时队尾元素可能正在出队中,而腾出新的队列空间
                {
                    newItems[i-front] = items[i % Capacity];
                }
                items = newItems; // 指向新的队列
                front = 0;      // 队列头设置为0
                rear = count; // 队列尾设置为有效元素长度 
            }
        }
    }
}
