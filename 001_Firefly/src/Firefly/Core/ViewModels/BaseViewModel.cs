/*
 * Base view model that raises PropertyChanged under the calling property's name, skipping it when
 * a setter passes a value equal to the stored one.
 */
using System;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using System.Net.Http;
using Firefly.Core.Models;
using Firefly.Core.Helpers;
using Firefly.Core.Services;
using Xamarin.Essentials;

namespace Firefly.Core.ViewModels
{
    public class BaseViewModel: INotifyPropertyChanged
    {
        public ILog Log { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        public void DoPropertyChanged<TProperty>(ref TProperty internalValue, TProperty value, [CallerMemberName]string caller = "")
        {
            // A null stored value always counts as a change, so setting null over null still
            // raises the event.
            if (internalValue != null && internalValue.Equals(value))
                return;

            // The field is assigned before raising, so handlers that read the property see the new
            // value.
            internalValue = value;
            DoPropertyChanged(caller);
        }

        public void DoPropertyChanged([CallerMemberName]string caller = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(caller));
        }
    }
}
