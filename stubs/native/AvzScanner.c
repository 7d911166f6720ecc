/*
 * Stand-in for AvzScanner.dll, the driver of the USB fingerprint enrolment reader, which cannot be
 * had. Only the functions CKT_AV_Bio.cs calls, over a simulated scanner: it draws a 256 x 296
 * grey-scale fingerprint (the size of the product's 75776-byte buffers) whose ridge pattern comes
 * from the finger on the glass and shifts a little with every capture, so two captures of one
 * finger give close but not equal features. A test seeds the scanner with AvzSimSetDevices (how
 * many readers are plugged in, 1 at start) and AvzSimSetFinger (which finger is placed, 1 at
 * start).
 *
 * The feature is 256 bytes: the ridge direction of each cell of a 16 x 16 grid (1 to 255,
 * 0 outside the finger). Status results are 0 for done; AvzFindDevice returns the reader count.
 */
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>

#define W 256
#define H 296
#define GRID 16
#define FEATURE 256

static int devices = 1;
static int opened = 0;
static int finger = 1;
static unsigned captures = 0;

void AvzSimSetDevices(int count) { devices = count < 0 ? 0 : count; if (devices == 0) opened = 0; }
void AvzSimSetFinger(int id) { finger = id; captures = 0; }

uint16_t AvzFindDevice(uint8_t *pDeviceName)
{
    if (devices > 0 && pDeviceName) strcpy((char *)pDeviceName, "AvzScanner (simulated)");
    return (uint16_t)devices;
}

uint32_t AvzOpenDevice(int16_t uDeviceID, uint32_t hWnd)
{
    if (uDeviceID < 0 || uDeviceID >= devices) return 1;
    opened = 1;
    return 0;
}

/* uStatus: 1 with an image captured, 0 when the reader is not open. */
void AvzGetImage(int16_t uDeviceID, uint8_t *pImage, uint16_t *uStatus)
{
    /* The finger decides the ridge centre, spacing and twist; the capture count a small shift. */
    double cx = W / 2 + (finger * 37 % 61) - 30 + (captures % 3);
    double cy = H / 2 + (finger * 53 % 71) - 35 + (captures % 2);
    double spacing = 0.55 + (finger % 7) * 0.04;
    double twist = (finger % 5) * 0.35;
    int x, y;

    if (!opened || uDeviceID < 0 || uDeviceID >= devices || !pImage) {
        if (uStatus) *uStatus = 0;
        return;
    }
    for (y = 0; y < H; y++)
        for (x = 0; x < W; x++) {
            double ex = (x - W / 2.0) / (W * 0.45), ey = (y - H / 2.0) / (H * 0.47);
            double dx = x - cx, dy = y - cy;
            double r = sqrt(dx * dx + dy * dy), a = atan2(dy, dx);
            pImage[y * W + x] = ex * ex + ey * ey > 1.0 ? 255
                : (uint8_t)(128 + 110 * sin(r * spacing + twist * a));
        }
    captures++;
    if (uStatus) *uStatus = 1;
}

/*
 * Extracts the feature and writes the binarised image (ridges 0, valleys 255); with bdrawfea the
 * grid cells that carry a direction are marked 128. bthin and uRate are not used.
 */
int AvzProcess(const uint8_t *pimagein, uint8_t *feature, uint8_t *pimagebin, uint8_t bthin, uint8_t bdrawfea, uint16_t uRate)
{
    const int cw = W / GRID, ch = H / GRID;
    int gx, gy, x, y, i;

    if (!pimagein || !feature) return 1;
    for (gy = 0; gy < GRID; gy++)
        for (gx = 0; gx < GRID; gx++) {
            double gxx = 0, gyy = 0, gxy = 0;
            int inside = 1;
            for (y = gy * ch + 1; y < (gy + 1) * ch - 1; y++)
                for (x = gx * cw + 1; x < (gx + 1) * cw - 1; x++) {
                    double dx = pimagein[y * W + x + 1] - pimagein[y * W + x - 1];
                    double dy = pimagein[(y + 1) * W + x] - pimagein[(y - 1) * W + x];
                    if (pimagein[y * W + x] == 255) inside = 0;
                    gxx += dx * dx;
                    gyy += dy * dy;
                    gxy += dx * dy;
                }
            feature[gy * GRID + gx] = inside && gxx + gyy > 0
                ? (uint8_t)(1 + (0.5 * atan2(2 * gxy, gxx - gyy) + M_PI / 2) / M_PI * 254)
                : 0;
        }
    if (pimagebin) {
        for (i = 0; i < W * H; i++) pimagebin[i] = pimagein[i] < 128 ? 0 : 255;
        if (bdrawfea)
            for (i = 0; i < FEATURE; i++)
                if (feature[i]) pimagebin[((i / GRID) * ch + ch / 2) * W + (i % GRID) * cw + cw / 2] = 128;
    }
    return 0;
}

static void put16(uint8_t *p, uint32_t v) { p[0] = v; p[1] = v >> 8; }
static void put32(uint8_t *p, uint32_t v) { p[0] = v; p[1] = v >> 8; p[2] = v >> 16; p[3] = v >> 24; }

/* A bottom-up BMP of W x H at 8 (with a grey palette) or 24 bits a pixel. */
static uint16_t save_bmp(const char *pName, const uint8_t *praw, int bits)
{
    uint8_t head[54] = { 'B', 'M' };
    uint32_t palette = bits == 8 ? 256 * 4 : 0, row = W * bits / 8;
    FILE *f;
    int x, y;

    if (!pName || !praw || !(f = fopen(pName, "wb"))) return 1;
    put32(head + 2, 54 + palette + row * H);
    put32(head + 10, 54 + palette);
    put32(head + 14, 40);
    put32(head + 18, W);
    put32(head + 22, H);
    put16(head + 26, 1);
    put16(head + 28, bits);
    put32(head + 34, row * H);
    put32(head + 46, bits == 8 ? 256 : 0);
    fwrite(head, 1, sizeof head, f);
    for (x = 0; bits == 8 && x < 256; x++) {
        uint8_t entry[4] = { x, x, x, 0 };
        fwrite(entry, 1, 4, f);
    }
    for (y = H - 1; y >= 0; y--)
        for (x = 0; x < W; x++) {
            uint8_t v = praw[y * W + x];
            uint8_t bgr[3] = { v == 128 ? 0 : v, v == 128 ? 0 : v, v == 128 ? 255 : v };
            if (bits == 8) fputc(v, f); else fwrite(bgr, 1, 3, f);
        }
    return fclose(f) == 0 ? 0 : 1;
}

/* The captured image as grey-scale BMP. */
uint16_t AvzSaveHueBMPFile(const char *pName, const uint8_t *praw)
{
    return save_bmp(pName, praw, 8);
}

/* The binarised image as colour BMP, feature marks in red. */
uint16_t AvzSaveClrBMPFile(const char *pName, const uint8_t *praw)
{
    return save_bmp(pName, praw, 24);
}

/* The enrolment template: the two features one after the other, 512 bytes. */
uint16_t AvzPackFeature(const uint8_t *pFeature1, const uint8_t *pFeature2, uint8_t *pFeatureBuf)
{
    if (!pFeature1 || !pFeature2 || !pFeatureBuf) return 1;
    memcpy(pFeatureBuf, pFeature1, FEATURE);
    memcpy(pFeatureBuf + FEATURE, pFeature2, FEATURE);
    return 0;
}
