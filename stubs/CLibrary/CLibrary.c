/* Stand-in for the native digit classifier CLibrary.dll of DirectoryMonitorService (001).
   Adding99(x): start-up library check. digitAnalysis(modelFolder, imageFile): compares the P5 PGM
   imageFile with one template per digit (modelFolder + "<d>.pgm", P2 or P5, scaled to the image's size)
   and returns a pointer to 10 float confidences (digits 0-9, summing to 1): the image is correlated with the
   wheel at every position (template d moved up by 0..h-1 rows over template d+1), a softmax over the
   positions weighs them, and each position's weight goes to its two digits in the proportion it shows of
   each: a clean digit scores near 1, a wheel half way between two digits shares its score between them. */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>

#define SHARPNESS 50.0 /* weight of a wheel position: exp(SHARPNESS * (its correlation - the best one)) */

int Adding99(int x)
{
    return x + 99;
}

/* Reads a P2 or P5 PGM; returns the pixels (malloc'd) or NULL. */
static unsigned char *read_pgm(const char *path, int *w, int *h)
{
    FILE *f = fopen(path, "rb");
    char magic[3] = {0};
    int maxval, c, i;
    unsigned char *pix;
    if (!f) return NULL;
    if (fscanf(f, "%2s", magic) != 1 || magic[0] != 'P' || (magic[1] != '2' && magic[1] != '5')) { fclose(f); return NULL; }
    for (i = 0; i < 3; i++) {
        while ((c = fgetc(f)) == '#' || c == ' ' || c == '\n' || c == '\r' || c == '\t')
            if (c == '#') while ((c = fgetc(f)) != '\n' && c != EOF) ;
        ungetc(c, f);
        if (fscanf(f, "%d", i == 0 ? w : i == 1 ? h : &maxval) != 1) { fclose(f); return NULL; }
    }
    fgetc(f); /* the single whitespace before the raster */
    pix = malloc((size_t)*w * *h);
    for (i = 0; i < *w * *h; i++) {
        int v = 0;
        if (magic[1] == '5') v = fgetc(f);
        else if (fscanf(f, "%d", &v) != 1) v = EOF;
        if (v == EOF) { free(pix); fclose(f); return NULL; }
        pix[i] = (unsigned char)(v * 255 / (maxval > 0 ? maxval : 255));
    }
    fclose(f);
    return pix;
}

/* Pearson correlation of the image with the wheel at digit d moved on by shift rows: the rows shift.. of
   template d over the first rows of template d+1 (each scaled, nearest neighbour, to the image's size). */
static double correlate(const unsigned char *img, int w, int h, unsigned char *const *tpl, const int *tw, const int *th, int d, int shift)
{
    double sa = 0, sb = 0, saa = 0, sbb = 0, sab = 0, n = (double)w * h, cov, va, vb;
    int x, y;
    for (y = 0; y < h; y++)
        for (x = 0; x < w; x++) {
            int t = y + shift < h ? d : (d + 1) % 10, r = (y + shift) % h;
            double a = img[y * w + x], b = tpl[t][(r * th[t] / h) * tw[t] + x * tw[t] / w];
            sa += a; sb += b; saa += a * a; sbb += b * b; sab += a * b;
        }
    cov = sab - sa * sb / n; va = saa - sa * sa / n; vb = sbb - sb * sb / n;
    return va > 0 && vb > 0 ? cov / sqrt(va * vb) : 0;
}

float *digitAnalysis(const char *modelFolder, const char *imageFile)
{
    static __thread float confidence[10]; /* per calling thread: the service may analyse two images at once */
    double share[10] = {0}, best = -1, sum = 0;
    unsigned char *tpl[10];
    int w, h, d, tw[10], th[10], shift, found = 0;
    unsigned char *img = read_pgm(imageFile, &w, &h);
    for (d = 0; d < 10; d++) {
        char path[4096];
        snprintf(path, sizeof path, "%s%d.pgm", modelFolder, d);
        tpl[d] = img ? read_pgm(path, &tw[d], &th[d]) : NULL;
        found += tpl[d] != NULL;
    }
    double *r = found == 10 ? malloc(sizeof(double) * 10 * h) : NULL; /* r[d * h + shift]: wheel position's correlation */
    for (d = 0; r && d < 10; d++)
        for (shift = 0; shift < h; shift++) {
            r[d * h + shift] = correlate(img, w, h, tpl, tw, th, d, shift);
            if (r[d * h + shift] > best) best = r[d * h + shift];
        }
    /* each wheel position (digit d moved on by shift rows) shares its weight between the two digits it shows */
    for (d = 0; r && d < 10; d++)
        for (shift = 0; shift < h; shift++) {
            double p = exp(SHARPNESS * (r[d * h + shift] - best));
            share[d] += p * (h - shift) / h;
            share[(d + 1) % 10] += p * shift / h;
            sum += p;
        }
    for (d = 0; d < 10; d++) {
        confidence[d] = sum > 0 ? (float)(share[d] / sum) : 0.1f;
        free(tpl[d]);
    }
    free(r);
    free(img);
    return confidence;
}
