// line 1 stand-in for the design's cog.v template: each line holds its number and the words the builders edit
line 2
line 3
line 4
line 5
line 6
line 7
line 8
line 9
line 10
line 11
line 12
line 13
line 14
line 15
line 16
line 17
line 18
line 19
line 20
line 21
line 22
line 23
line 24
line 25
line 26
line 27
line 28
line 29
line 30
line 31
line 32
line 33
line 34
line 35
line 36
line 37
line 38
line 39
line 40
line 41
line 42
line 43
line 44
line 45
line 46
line 47
line 48
line 49
line 50
line 51
line 52
line 53
line 54
line 55
line 56
line 57
line 58
line 59
line 60
line 61
line 62
line 63
line 64
line 65
line 66
line 67
line 68
line 69
line 70
line 71
line 72
line 73
line 74
line 75
line 76
line 77
line 78
line 79
line 80
line 81
line 82
line 83
line 84
line 85
line 86
line 87
line 88
line 89
line 90
line 91
line 92
line 93
line 94
line 95
line 96
line 97
line 98
line 99
line 100
line 101
line 102
line 103
line 104
line 105
line 106
line 107
line 108
line 109
line 110
line 111
line 112
line 113
line 114
line 115
line 116
line 117
line 118
line 119
line 120
line 121
line 122
line 123
line 124
line 125
line 126
line 127
line 128
line 129
line 130
line 131
line 132
line 133
line 134
line 135
line 136
line 137
line 138
line 139
line 140
line 141
line 142
line 143
line 144
line 145
line 146
line 147
line 148
line 149
line 150
line 151
line 152
line 153 counters
line 154 video
line 155
line 156
line 157
line 158
line 159
line 160
line 161
line 162
line 163
line 164
line 165
line 166
line 167
line 168
line 169
line 170
line 171
line 172
line 173
line 174
line 175
line 176
line 177
line 178
line 179
line 180
line 181
line 182
line 183
line 184
line 185 pin_in pin_out pin_dir
line 186 pin_in pin_out pin_dir
line 187 pin_in pin_out pin_dir
line 188 pin_in pin_out pin_dir
line 189
line 190
line 191
line 192
line 193
line 194
line 195
line 196
line 197
line 198
line 199
line 200
line 201
line 202
line 203
line 204
line 205
line 206
line 207
line 208
line 209
line 210
line 211
line 212
line 213
line 214
line 215
line 216
line 217
line 218
line 219
line 220
line 221
line 222
line 223
line 224
line 225
line 226
line 227
line 228
line 229
line 230
line 231
line 232
line 233
line 234
line 235
line 236
line 237
line 238
line 239
line 240
line 241
line 242
line 243
line 244
line 245
line 246
line 247
line 248
line 249
line 250
line 251
line 252
line 253
line 254
line 255
line 256
line 257
line 258
line 259
line 260
line 261
line 262
line 263
line 264
line 265
line 266
line 267
line 268
line 269
line 270
line 271
line 272
line 273
line 274
line 275
line 276
line 277
line 278
line 279
line 280
line 281
line 282
line 283
line 284
line 285
line 286
line 287
line 288
line 289
line 290
line 291
line 292
line 293
line 294
line 295
line 296 outa h4
line 297 dira h6
line 298
line 299
line 300
line 301
line 302
line 303
line 304 video
line 305 video setscl hF
line 306 video
line 307
line 308
line 309
line 310
line 311
line 312
line 313
line 314
line 315
line 316
line 317
line 318
line 319
line 320
line 321
line 322
line 323
line 324
line 325
line 326
line 327
line 328
line 329
line 330 outa dira
line 331 outa dira
line 332 outa dira
line 333 outa dira
line 334 outa dira
line 335 outa dira
line 336 outa dira
line 337 outa dira
line 338 outa dira
line 339 outa dira
line 340 outa dira
line 341 outa dira
line 342 outa dira
line 343
line 344
line 345
line 346 ctra
line 347 ctra out
line 348 ctra
line 349 ctra
line 350 ctra
line 351 ctra
line 352 ctra
line 353 ctra
line 354 ctra
line 355 ctra
line 356 ctra
line 357 ctra pin_in
line 358 ctra
line 359 ctra pin_out
line 360 ctra
line 361 ctra
line 362 ctrb phsb
line 363 ctrb phsb _out
line 364 pllb
line 365 ctrb frqb phsb
line 366 ctrb frqb phsb
line 367 ctrb frqb phsb
line 368 ctrb frqb phsb
line 369 ctrb frqb phsb
line 370 ctrb frqb phsb
line 371 ctrb frqb phsb
line 372 ctrb frqb phsb
line 373 ctrb pin_in
line 374 ctrb frqb phsb
line 375 ctrb _out
line 376 pllb
line 377 pllb
line 378 counters
line 379 counters
line 380 counters
line 381 counters
line 382 counters
line 383 video
line 384 video
line 385 video
line 386 video
line 387 video
line 388 video
line 389 video
line 390 video
line 391 video
line 392 video
line 393 video
line 394 video
line 395 video
line 396 video
line 397 video
line 398 video
line 399 video
line 400
line 401
line 402
line 403
line 404
line 405
line 406
line 407
line 408
line 409
line 410
line 411
line 412
line 413
line 414
line 415
line 416
line 417
line 418
line 419
line 420
line 421
line 422
line 423 pin_in F2
line 424 phsa
line 425 phsb FD
line 426
line 427
line 428
line 429
line 430
line 431
line 432
line 433
line 434
line 435
line 436
line 437
line 438
line 439
line 440
line 441
line 442
line 443
line 444
line 445
line 446
line 447
line 448
line 449
line 450
line 451
line 452
line 453
line 454
line 455
line 456
line 457
line 458
line 459
line 460
line 461
line 462
line 463
line 464
line 465
line 466
line 467
line 468
line 469
line 470
line 471
line 472
line 473
line 474
line 475
line 476
line 477
line 478
line 479
line 480
line 481
line 482
line 483
line 484
line 485
line 486
line 487
line 488
line 489
line 490
line 491
line 492
line 493
line 494
line 495
line 496
line 497
line 498
line 499
line 500
line 501
line 502
line 503
line 504
line 505
line 506
line 507
line 508
line 509
line 510
line 511 pin_in
line 512
line 513
line 514
line 515
line 516
line 517
line 518
line 519 video
line 520
line 521
line 522
line 523
line 524
line 525
line 526
line 527 pin_out
line 528
line 529 dira pin_dir
line 530
