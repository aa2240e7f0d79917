signal
