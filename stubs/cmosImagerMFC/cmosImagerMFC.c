/*
 * STAND-IN for the LPI camera's Windows driver, cmosImagerMFC.dll. There is no camera here: this
 * plain native library exports the functions CMos imports, with the signatures it declares, and
 * lets CMos run. It reports API version 1, keeps each control's value and auto flag as they are
 * set, within fixed ranges, and hands out 24-bit BGR frames, bottom-up, of a synthetic sky whose
 * level follows offset, gain and exposure, with one star and noise that changes every frame.
 * Asking for control 5 (the driver's control dialog) counts the request and returns the count.
 *
 * Built with: gcc -shared -fPIC -o libcmosImagerMFC.so cmosImagerMFC.c
 */
#include <stdint.h>
#include <string.h>
#include <math.h>

#define WIDTH 320
#define HEIGHT 240
#define CONTROLS 7

enum { OFFSET, GAIN, BINNING, ROI, EXPOSURE, CONTROL_DIALOG, RESOLUTION_DIALOG };

static const int minimum[CONTROLS] = { 0, 0, 0, 0, 1, 0, 0 };
static const int maximum[CONTROLS] = { 255, 1023, 0x00010001, 0, 60000, 0, 0 };
static int value[CONTROLS] = { 32, 256, 0x00010001, 0, 100, 0, 0 };
static signed char automatic[CONTROLS];
static int ready;
static unsigned int frame;
static unsigned char image[WIDTH * HEIGHT * 3];

static int copy_text(const char *text, signed char *buffer, uint32_t length, uint32_t *copied)
{
	uint32_t size = (uint32_t)strlen(text) + 1;
	if (size > length)
		return 0;
	memcpy(buffer, text, size);
	*copied = size;
	return 1;
}

uint32_t GetApiVersion(void) { return 1; }
uint32_t GetApiRevision(void) { return 2; }

int GetApiDate(signed char *buffer, uint32_t length, uint32_t *copied)
{
	return copy_text("2026-12-15", buffer, length, copied);
}

int GetApiDescription(signed char *buffer, uint32_t length, uint32_t *copied)
{
	return copy_text("LPI camera stand-in", buffer, length, copied);
}

uint32_t InitImagerDirect(void)
{
	ready = 1;
	return 1;
}

void ShutdownImager(void)
{
	ready = 0;
}

int GetImagerControlRange(uint32_t control, int *min, int *max)
{
	if (control >= CONTROLS)
		return 0;
	*min = minimum[control];
	*max = maximum[control];
	return 1;
}

int SetImagerControl(uint32_t control, int val, signed char autoFlag)
{
	if (!ready || control >= CONTROLS || control == CONTROL_DIALOG || val < minimum[control] || val > maximum[control])
		return 0;
	value[control] = val;
	automatic[control] = autoFlag;
	return 1;
}

int GetImagerControl(uint32_t control, int *val, signed char *autoFlag)
{
	if (!ready || control >= CONTROLS)
		return 0;
	if (control == CONTROL_DIALOG)
		value[control]++;
	*val = value[control];
	*autoFlag = automatic[control];
	return 1;
}

/* Returns 0 and the frame's address, size and bits per pixel; 1 when the camera is not open. */
uint32_t GetImage(uint64_t *buffer, uint32_t *width, uint32_t *height, uint32_t *bpp)
{
	unsigned int seed = ++frame * 2654435761u;
	double level = 16 + value[OFFSET] / 8.0 + value[EXPOSURE] * (value[GAIN] + 1) / 20000.0;
	int x, y, c;
	if (!ready)
		return 1;
	for (y = 0; y < HEIGHT; y++)
		for (x = 0; x < WIDTH; x++)
		{
			/* Row y of the picture is row HEIGHT-1-y of the buffer. */
			unsigned char *pixel = image + ((HEIGHT - 1 - y) * WIDTH + x) * 3;
			double star = 4 * level * exp(-((x - 100) * (x - 100) + (y - 80) * (y - 80)) / 8.0);
			for (c = 0; c < 3; c++)
			{
				double v;
				seed = seed * 1103515245u + 12345u;
				v = level * (0.8 + 0.2 * c) + star + (seed >> 16) % 7;
				pixel[c] = v > 255 ? 255 : (unsigned char)v;
			}
		}
	*buffer = (uint64_t)(uintptr_t)image;
	*width = WIDTH;
	*height = HEIGHT;
	*bpp = 24;
	return 0;
}
