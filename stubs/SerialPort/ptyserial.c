/* Stand-in for the modem lines (DTR, RTS) of the serial port that the stand-in serial scale gives:
   a pseudo-terminal made by socat (stubs/SerialScale/scale). A pseudo-terminal has no modem lines,
   and Linux answers their ioctls with ENOTTY, which Mono's SerialPort takes as a port it cannot
   open. The SerialPort stand-in (SerialPort.cs beside this file) maps Mono's set_signal to this one: on a terminal
   without modem lines there is nothing to set; on any other port Mono's own set_signal runs.
   Built as libptyserial.so beside the program, linked to Mono's libMonoPosixHelper, whose other
   functions it hands on. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <sys/ioctl.h>
#include <unistd.h>

int set_signal(int fd, int signal, int value)
{
    static int (*mono_set_signal)(int, int, int);
    int lines;

    if (ioctl(fd, TIOCMGET, &lines) == -1 && errno == ENOTTY && isatty(fd))
        return 1;
    if (!mono_set_signal)
        mono_set_signal = (int (*)(int, int, int))dlsym(RTLD_NEXT, "set_signal");
    return mono_set_signal(fd, signal, value);
}
