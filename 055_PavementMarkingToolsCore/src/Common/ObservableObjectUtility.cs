/*
 * Assigns value and raises the change notification only when it differs under the default equality
 * comparer, and returns whether it changed; propertyName defaults to the calling member's name.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Common
{
    public static class ObservableObjectUtility
    {
        public static bool SetProperty<T>(ref T storage, T value, Action<string> notifyPropertyChanged, [CallerMemberName] string propertyName = "")
        {
            if (EqualityComparer<T>.Default.Equals(storage, value)) return false;

            storage = value;
            notifyPropertyChanged(propertyName);
            return true;
        }
    }
}
