/* Stand-in for pb.dll, the fingerprint reader's driver: a device's, not to be had here.
   The sensor is 200 rows by 256 columns of 8-bit grey, dark ridges on white. What lies on it is
   read at each pbGetRawImage from the binary PGM (P5) file that PB_SENSOR_IMAGE names: no file
   there is no finger (a white image); PB_SENSOR_IMAGE unset is no reader connected. Every answer
   is computed from the image, block by block of 8 by 8 pixels; the finger is the blocks that hold
   a dark pixel, and a template is the ridge orientation of each block. */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ROWS 200
#define COLS 256
#define BLOCK 8
#define BLOCK_ROWS (ROWS / BLOCK)
#define BLOCK_COLS (COLS / BLOCK)
#define TEMPLATE_SIZE (BLOCK_ROWS * BLOCK_COLS)
#define DARK 128

enum { PBOK, PBNOREADER, PBINVALID_PARAMETERS = 3, PBINVALID_TEMPLATE };
#define PBSENSOR 2 /* the capabilities bit of a fingerprint sensor */

static int security_level = 4;

static int finger_block(const unsigned char *image, int block_row, int block_col)
{
    int row, col;
    for (row = block_row * BLOCK; row < (block_row + 1) * BLOCK; row++)
        for (col = block_col * BLOCK; col < (block_col + 1) * BLOCK; col++)
            if (image[row * COLS + col] < DARK) return 1;
    return 0;
}

/* 0 for a block outside the finger or without texture, else 1 plus its orientation in degrees. */
static void features(const unsigned char *image, unsigned char *template)
{
    int br, bc, row, col;
    for (br = 0; br < BLOCK_ROWS; br++)
        for (bc = 0; bc < BLOCK_COLS; bc++) {
            double gxx = 0, gyy = 0, gxy = 0;
            for (row = br * BLOCK; row < (br + 1) * BLOCK; row++)
                for (col = bc * BLOCK; col < (bc + 1) * BLOCK; col++) {
                    const unsigned char *p = image + row * COLS + col;
                    double gx, gy;
                    if (row == 0 || col == 0 || row == ROWS - 1 || col == COLS - 1) continue;
                    gx = p[1] - p[-1];
                    gy = p[COLS] - p[-COLS];
                    gxx += gx * gx; gyy += gy * gy; gxy += gx * gy;
                }
            template[br * BLOCK_COLS + bc] = !finger_block(image, br, bc) || gxx + gyy == 0 ? 0
                : 1 + (int)fmod(atan2(2 * gxy, gxx - gyy) * 90 / M_PI + 180, 180);
        }
}

static int present(const unsigned char *image)
{
    int i, dark = 0;
    for (i = 0; i < ROWS * COLS; i++) dark += image[i] < DARK;
    return dark * 10 >= ROWS * COLS;
}

int pbInitialize(void) { return getenv("PB_SENSOR_IMAGE") ? PBOK : PBNOREADER; }
int pbClose(void) { return PBOK; }
int pbGetCapabilities(int *capabilities) { *capabilities = PBSENSOR; return PBOK; }
int pbGetRawImageSize(int *rows, int *cols) { *rows = ROWS; *cols = COLS; return PBOK; }
int pbGetTemplateSize(int *size) { *size = TEMPLATE_SIZE; return PBOK; }
int pbGetSecurityLevel(int *level) { *level = security_level; return PBOK; }

int pbSetSecurityLevel(int level)
{
    if (level < 1 || level > 7) return PBINVALID_PARAMETERS;
    security_level = level;
    return PBOK;
}

int pbGetRawImage(unsigned char *image)
{
    const char *path = getenv("PB_SENSOR_IMAGE");
    int width, height, maxval, ok;
    FILE *file;
    if (!path) return PBNOREADER;
    memset(image, 255, ROWS * COLS);
    if (!(file = fopen(path, "rb"))) return PBOK;
    ok = fscanf(file, "P5 %d %d %d", &width, &height, &maxval) == 3 && fgetc(file) != EOF &&
         width == COLS && height == ROWS && maxval == 255 && fread(image, 1, ROWS * COLS, file) == ROWS * COLS;
    fclose(file);
    return ok ? PBOK : PBINVALID_PARAMETERS;
}

int pbFingerPresent(const unsigned char *image, int *is_present)
{
    *is_present = present(image);
    return PBOK;
}

/* Brightness and contrast of the finger's blocks: -1 too dark, 1 too light; the measure is the
   standard deviation of their grey levels, at most 127. */
int pbTextureQuality(const unsigned char *image, int *brightness, int *measure)
{
    double sum = 0, squares = 0, n = 0, mean;
    int br, bc, row, col;
    for (br = 0; br < BLOCK_ROWS; br++)
        for (bc = 0; bc < BLOCK_COLS; bc++) {
            if (!finger_block(image, br, bc)) continue;
            for (row = br * BLOCK; row < (br + 1) * BLOCK; row++)
                for (col = bc * BLOCK; col < (bc + 1) * BLOCK; col++) {
                    double v = image[row * COLS + col];
                    sum += v; squares += v * v; n++;
                }
        }
    mean = n ? sum / n : 255;
    *brightness = mean < 80 ? -1 : mean > 190 ? 1 : 0;
    *measure = n ? (int)fmin(127, sqrt(fmax(0, squares / n - mean * mean))) : 0;
    return PBOK;
}

/* Each is 1 when the finger reaches that edge of the sensor. */
int pbFingerPosition(const unsigned char *image, int *high, int *low, int *left, int *right)
{
    int i;
    *high = *low = *left = *right = 0;
    for (i = 0; i < BLOCK_COLS; i++) {
        *high |= finger_block(image, 0, i);
        *low |= finger_block(image, BLOCK_ROWS - 1, i);
    }
    for (i = 0; i < BLOCK_ROWS; i++) {
        *left |= finger_block(image, i, 0);
        *right |= finger_block(image, i, BLOCK_COLS - 1);
    }
    return PBOK;
}

int pbEnroll(unsigned char *template, const unsigned char *image, int *valid)
{
    features(image, template);
    *valid = present(image);
    return PBOK;
}

/* A match when the image's ridges cover at least half of the template's blocks and their
   orientations differ there by at most 4 degrees a security level on average. */
int pbVerifyFingerprintEx(const unsigned char *template, const unsigned char *image, int *match)
{
    unsigned char found[TEMPLATE_SIZE];
    int i, enrolled = 0, common = 0;
    double difference = 0;
    features(image, found);
    for (i = 0; i < TEMPLATE_SIZE; i++) {
        int d;
        if (template[i] > 180) return PBINVALID_TEMPLATE;
        if (!template[i]) continue;
        enrolled++;
        if (!found[i]) continue;
        d = abs(template[i] - found[i]);
        difference += d > 90 ? 180 - d : d;
        common++;
    }
    if (!enrolled) return PBINVALID_TEMPLATE;
    *match = common * 2 >= enrolled && difference / common <= 4.0 * security_level;
    return PBOK;
}
