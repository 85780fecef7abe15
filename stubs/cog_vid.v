// stand-in for the design's cog_vid.v: build copies it as it is
