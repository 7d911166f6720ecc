/*
 * Stand-in for LLV3QRCodeSdk32.dll, the native QR visitor-pass SDK of the door controllers, which
 * cannot be had. Only the two functions LLKM.cs calls (cdecl), plus LLV3QRCodeDecryStr, which
 * reverses this stand-in's own output so a test can check what went into a pass.
 *
 * LLV3QRCodeCreateEncryStr writes the input as text,
 *   device_type|type|net_control|start|valid_minutes|valid_times|usr_type|create|auto_floor|floors|llid|macs
 * (numbers in decimal, floors as hex of the 92 floor bytes without trailing zero bytes), then
 * XORs it with a key stream drawn from secKey and returns it as upper-case hex: the same input
 * and key always give the same string. Returned strings and the default input live in per-thread
 * buffers that the next call of the same thread reuses; the caller frees nothing.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* The layout of the product's QrCodeInput (LayoutKind.Sequential, Pack = 8). */
typedef struct {
    uint8_t qrcode_device_type;
    uint8_t qrcode_type;
    uint8_t qrcode_net_control_type;
    uint32_t qrcode_start_timespan;
    uint16_t qrcode_valid_minutes;
    uint8_t qrcode_valid_times;
    uint8_t qrcode_usr_type;
    uint64_t qrcode_create_timespan __attribute__((aligned(8)));
    uint8_t qrcode_auto_floor;
    uint8_t qrcode_manaul_floors[92];
} QrCodeInput;

static __thread QrCodeInput default_input;
static __thread char *text_buf, *out_buf;
static __thread size_t text_cap, out_cap;

static char *reserve(char **buf, size_t *cap, size_t size)
{
    if (size > *cap) {
        char *grown = realloc(*buf, size);
        if (!grown) return NULL;
        *buf = grown;
        *cap = size;
    }
    return *buf;
}

/* Key stream: FNV-1a of the key as seed, then xorshift32, one byte per step. */
static uint32_t key_seed(const char *key)
{
    uint32_t h = 2166136261u;
    for (; key && *key; key++) h = (h ^ (uint8_t)*key) * 16777619u;
    return h ? h : 1;
}

static uint8_t key_next(uint32_t *s)
{
    *s ^= *s << 13;
    *s ^= *s >> 17;
    *s ^= *s << 5;
    return (uint8_t)(*s >> 24);
}

QrCodeInput *LLV3QRCodeCreateDefautInput(void)
{
    memset(&default_input, 0, sizeof default_input);
    return &default_input;
}

const char *LLV3QRCodeCreateEncryStr(const QrCodeInput *input, const char *llid, const char *secKey, const char *macStrings)
{
    char floors[2 * 92 + 1] = "";
    int last = 91;
    size_t size, len, i;
    uint32_t s;

    if (!input) return NULL;
    if (!llid) llid = "";
    if (!macStrings) macStrings = "";
    while (last >= 0 && input->qrcode_manaul_floors[last] == 0) last--;
    for (i = 0; (int)i <= last; i++) sprintf(floors + 2 * i, "%02X", input->qrcode_manaul_floors[i]);

    size = 160 + strlen(floors) + strlen(llid) + strlen(macStrings);
    if (!reserve(&text_buf, &text_cap, size)) return NULL;
    len = (size_t)snprintf(text_buf, size, "%u|%u|%u|%u|%u|%u|%u|%llu|%u|%s|%s|%s",
        input->qrcode_device_type, input->qrcode_type, input->qrcode_net_control_type,
        input->qrcode_start_timespan, input->qrcode_valid_minutes, input->qrcode_valid_times,
        input->qrcode_usr_type, (unsigned long long)input->qrcode_create_timespan,
        input->qrcode_auto_floor, floors, llid, macStrings);

    if (!reserve(&out_buf, &out_cap, 2 * len + 1)) return NULL;
    s = key_seed(secKey);
    for (i = 0; i < len; i++) sprintf(out_buf + 2 * i, "%02X", (uint8_t)text_buf[i] ^ key_next(&s));
    out_buf[2 * len] = '\0';
    return out_buf;
}

static int hex_digit(char c)
{
    if (c >= '0' && c <= '9') return c - '0';
    if (c >= 'A' && c <= 'F') return c - 'A' + 10;
    return -1;
}

/* The text LLV3QRCodeCreateEncryStr encrypted with the same key, or NULL if enc is not its output. */
const char *LLV3QRCodeDecryStr(const char *enc, const char *secKey)
{
    size_t len, i;
    uint32_t s;

    if (!enc || (len = strlen(enc)) % 2) return NULL;
    if (!reserve(&text_buf, &text_cap, len / 2 + 1)) return NULL;
    s = key_seed(secKey);
    for (i = 0; i < len / 2; i++) {
        int hi = hex_digit(enc[2 * i]), lo = hex_digit(enc[2 * i + 1]);
        if (hi < 0 || lo < 0) return NULL;
        text_buf[i] = (char)((hi << 4 | lo) ^ key_next(&s));
    }
    text_buf[len / 2] = '\0';
    return text_buf;
}
