/* Stand-in for the audio-repeater helper ZenvitorAudioRepeater.dll, a Windows program that
 * copies sound from one device (/Input) to another (/Output). Built under that exact name so
 * that the process is found by it; it takes the helper's command line and runs until killed. */
#include <unistd.h>

int main(void)
{
    for (;;)
        pause();
}
