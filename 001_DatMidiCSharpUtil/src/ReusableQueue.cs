/*
 * Copies a sequence into an array once, then reads it front to back through a cursor that never
 * removes items, so Reinitialize rewinds it for another pass.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace DatMidiCSharpUtil
{
    public class ReusableQueue<T>
    {
        public ReusableQueue(IEnumerable<T> Source)
        {
            InternalArray = Source.ToArray();
            Reinitialize();
        }

        public void Reinitialize()
        {
            Index = 0;
        }

        private T[] InternalArray;

        private int Index;

        /// <summary>
        /// Callers should test HasElementLeft first; once Index reaches the end, the array indexer
        /// throws IndexOutOfRangeException.
        /// </summary>
        public T Pop()
        {
            T Result = InternalArray[Index];
            Index += 1;
            return Result;
        }

        public T Peek()
        {
            return InternalArray[Index];
        }

        public IEnumerable<T> PeekAll()
        {
            for (int Idx = Index; Idx < InternalArray.Length; Idx += 1)
            {
                yield return InternalArray[Idx];
            }
        }

        /// <summary>
        /// Counts every stored item, including those already popped, so five items still give 5
        /// after two Pops.
        /// </summary>
        public int Count
        {
            get { return InternalArray.Length; }
        }

        public bool HasElementLeft
        {
            get { return Index < Count; }
        }
    }
}
